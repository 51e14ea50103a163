' Stand-in for the AvalonEdit text editor, which NuGet does not serve here. It holds only what
' vnaEditarScript and vnaEditarVariables use: a plain editable text box with Text,
' ShowLineNumbers and SyntaxHighlighting, and the highlighting names those windows ask for.
' It draws no line numbers and colours no syntax.
Imports System.Windows.Controls

<Assembly: System.Windows.Markup.XmlnsDefinition("http://icsharpcode.net/sharpdevelop/avalonedit", "ICSharpCode.AvalonEdit")>

Public Class TextEditor
    Inherits TextBox

    Public Property ShowLineNumbers As Boolean
    Public Property SyntaxHighlighting As Highlighting.IHighlightingDefinition

    Public Sub New()
        AcceptsReturn = True
        AcceptsTab = True
        VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
    End Sub
End Class

Namespace Highlighting
    Public Interface IHighlightingDefinition
        ReadOnly Property Name As String
    End Interface

    Public Class HighlightingManager
        Public Shared ReadOnly Property Instance As New HighlightingManager

        Private ReadOnly nombres As String() = {"TSQL", "PowerShell", "Python"}

        Public Function GetDefinition(name As String) As IHighlightingDefinition
            If Not nombres.Contains(name) Then Return Nothing
            Return New Definicion(name)
        End Function

        Private Class Definicion
            Implements IHighlightingDefinition

            Public ReadOnly Property Name As String Implements IHighlightingDefinition.Name

            Public Sub New(name As String)
                Me.Name = name
            End Sub
        End Class
    End Class
End Namespace
