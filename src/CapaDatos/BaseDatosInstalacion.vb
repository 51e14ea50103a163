Namespace CapaDatos
''' <summary>
''' Generador e Interprete de la instalación de una tabla para la base de datos correspondiente.
''' </summary>
Public Class BaseDatosInstalacion
    Inherits Base
    Public Property BaseDatos As BaseDatos
    Public Enum BaseDatosInstalacionEstado
        ' Posibles estados de instalación
        Esperando       ' Se esta a la espera de la instalación
        Instalando      ' Se esta instalando actualmente.
        Terminado       ' se termino la instalación.
    End Enum

    ''' <summary>
    ''' Estado actual de la instalación.
    ''' </summary>
    Public Property Estado As BaseDatosInstalacionEstado
        Get
            Return _Estado
        End Get
        Set(value As BaseDatosInstalacionEstado)
            _Estado = value
            ' Both names are raised because IconoEstado is computed from Estado and has no setter,
            ' so bindings to the icon refresh only through this call.
            _NCP("Estado")
            _NCP("IconoEstado")
        End Set
    End Property

    ''' <summary>
    ''' Obtiene la ubicación de los iconos según el estado.
    ''' </summary>
    Public ReadOnly Property IconoEstado As Uri
        Get
            ' Any state other than Esperando or Instalando, which includes Terminado, maps to the
            ' checkmark icon.
            Dim img = If(Estado = BaseDatosInstalacionEstado.Esperando, "time", If(Estado = BaseDatosInstalacionEstado.Instalando, "cd", "checkmark"))
            ' The icon name is the last path segment before the extension.
            Return New Uri($"http://img.icons8.com/officexs/16/000000/{img}.png")
        End Get
    End Property

    Private _Estado As BaseDatosInstalacionEstado

    Public Sub New(baseDatos As BaseDatos)
        Me.BaseDatos = baseDatos
    End Sub
End Class
End Namespace
