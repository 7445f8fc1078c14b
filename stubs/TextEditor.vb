' Stand-in for the ICSharpCode.TextEditor control, which can't be had here: a plain
' multi-line text box that takes the settings the add-in applies, and a syntax mode provider
' that reads the mode names from a folder's .xshd files. Only the members the add-in calls
' are here.
Imports System.IO
Imports System.Xml

Namespace ICSharpCode.TextEditor

    Public Class TextEditorControl
        Inherits UserControl

        Public ReadOnly TextEditorProperties As New TextEditorProperties
        Public ReadOnly ActiveTextAreaControl As New TextAreaControl

        Public Sub New()
            ActiveTextAreaControl.TextArea.Dock = DockStyle.Fill
            Controls.Add(ActiveTextAreaControl.TextArea)
        End Sub

        Public Overrides Property Text() As String
            Get
                Return ActiveTextAreaControl.TextArea.Text
            End Get
            Set(ByVal Value As String)
                ActiveTextAreaControl.TextArea.Text = Value
            End Set
        End Property

        ''' <summary>
        ''' Applies the properties to what the control shows; the text box takes the font.
        ''' </summary>
        Public Sub OptionsChanged()
            ActiveTextAreaControl.TextArea.Font = TextEditorProperties.Font
        End Sub
    End Class

    Public Class TextAreaControl
        Public ReadOnly TextArea As New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Both, .AcceptsTab = True}
    End Class

    Public Class TextEditorProperties
        Public AllowCaretBeyondEOL, AutoInsertCurlyBracket, ConvertTabsToSpaces, EnableFolding, HideMouseCursor As Boolean
        Public ShowEOLMarker, ShowHorizontalRuler, ShowInvalidLines, ShowLineNumbers, ShowMatchingBracket As Boolean
        Public ShowSpaces, ShowTabs, ShowVerticalRuler, UseAntiAliasedFont As Boolean
        Public TabIndent, VerticalRulerRow As Integer
        Public Font As Font
        Public IndentStyle As Document.IndentStyle
    End Class

End Namespace

Namespace ICSharpCode.TextEditor.Document

    Public Enum IndentStyle
        None = 0
        Auto = 1
        Smart = 2
    End Enum

    Public Class SyntaxMode
        Public Name As String
    End Class

    Public Class FileSyntaxModeProvider
        Public ReadOnly SyntaxModes As New List(Of SyntaxMode)

        ''' <summary>
        ''' Each .xshd file of the folder is a mode, named by its SyntaxDefinition's name.
        ''' </summary>
        Public Sub New(ByVal syntaxModeDirectory As String)
            For Each strFile As String In Directory.GetFiles(syntaxModeDirectory, "*.xshd")
                Dim xmlMode As New XmlDocument
                xmlMode.Load(strFile)
                SyntaxModes.Add(New SyntaxMode With {.Name = xmlMode.DocumentElement.GetAttribute("name")})
            Next
        End Sub
    End Class

End Namespace
