' Holds a named instruction attached to a NodoScript and tagged as SQL or Python. It runs that
' text against a database shared by every instance through BaseDatosActual. Each setter raises a
' change notification through the inherited _NCP. The chained constructors set Script and Tipo
' first, then Nombre, then Instruccion. The four execution methods each pass Instruccion as text
' commands with the caller's parameters, and they differ only in the result form they ask for.
Namespace Instalacion
    Public Class NodoScriptVariable
        Inherits Base

        Public Enum TipoVariable
            Sql
            Python
        End Enum

        Private _Script As NodoScript
        Private _Tipo As TipoVariable
        Private _Nombre As String
        Private _Instruccion As String

        ''' <summary>
        ''' This is shared by all instances, so assigning it redirects every variable's execution.
        ''' While it is Nothing, the execution methods return without running anything.
        ''' </summary>
        Public Shared Property BaseDatosActual As CapaDatos.BaseDatos

        Public Property Script As NodoScript
            Get
                Return Me._Script
            End Get
            Set(value As NodoScript)
                Me._Script = value
                Me._NCP("Script")
            End Set
        End Property

        Public Property Tipo As TipoVariable
            Get
                Return Me._Tipo
            End Get
            Set(value As TipoVariable)
                Me._Tipo = value
                Me._NCP("Tipo")
            End Set
        End Property

        Public Property Nombre As String
            Get
                Return Me._Nombre
            End Get
            Set(value As String)
                Me._Nombre = value
                Me._NCP("Nombre")
            End Set
        End Property

        Public Property Instruccion As String
            Get
                Return Me._Instruccion
            End Get
            Set(value As String)
                Me._Instruccion = value
                Me._NCP("Instruccion")
            End Set
        End Property

        ''' <summary>
        ''' The constructor assigns through the properties rather than the fields, so each
        ''' constructor argument also raises a notification.
        ''' </summary>
        Public Sub New(script As NodoScript, tipo As TipoVariable)
            Me.Script = script
            Me.Tipo = tipo
        End Sub

        Public Sub New(script As NodoScript, tipo As TipoVariable, nombre As String)
            Me.New(script, tipo)
            Me.Nombre = nombre
        End Sub

        Public Sub New(script As NodoScript, tipo As TipoVariable, nombre As String, instruccion As String)
            Me.New(script, tipo, nombre)
            Me.Instruccion = instruccion
        End Sub

        Public Function Comando(Optional parametros As Object = Nothing) As Integer
            ' With no database, Return Nothing in an Integer function yields 0. A caller can't
            ' tell this case from a command that affected zero rows.
            If BaseDatosActual Is Nothing Then Return Nothing
            Return BaseDatosActual.EjecutarComando(Me.Instruccion, parametros, CommandType.Text)
        End Function

        Public Function Escalar(Optional parametros As Object = Nothing) As Object
            If BaseDatosActual Is Nothing Then Return Nothing
            Return BaseDatosActual.EjecutarEscalar(Me.Instruccion, parametros, CommandType.Text)
        End Function

        Public Function Lector(Optional parametros As Object = Nothing) As Data.Common.DbDataReader
            If BaseDatosActual Is Nothing Then Return Nothing
            Return BaseDatosActual.EjecutarLector(Me.Instruccion, parametros, CommandType.Text)
        End Function

        Public Function TablaMemoria(Optional parametros As Object = Nothing) As DataTable
            If BaseDatosActual Is Nothing Then Return Nothing
            Return BaseDatosActual.CrearTablaMemoria(Me.Instruccion, parametros, CommandType.Text)
        End Function
    End Class
End Namespace
