' Stand-in for Office's command bars (office.dll, Microsoft.Office.Core), which can't be had
' here. A command bar is backed by a real ToolStrip of the stand-in host's main window, and a
' command bar button by a ToolStripButton on it. Only the members the add-in calls are here.

Namespace Microsoft.Office.Core

    Public Enum MsoButtonStyle
        msoButtonIcon = 1
    End Enum

    Public Class _CommandBars
        Private ReadOnly _bars As New Dictionary(Of String, CommandBar)

        Public Sub Add(ByVal bar As CommandBar)
            _bars.Add(bar.Strip.Name, bar)
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As CommandBar
            Get
                Return _bars(name)
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Strip As ToolStrip

        Public Sub New(ByVal toolStrip As ToolStrip)
            Strip = toolStrip
        End Sub

        Public ReadOnly Property Controls() As ToolStripItemCollection
            Get
                Return Strip.Items
            End Get
        End Property

        ''' <summary>
        ''' Finds a button of this bar by its Tag; the other criteria are not used by the add-in.
        ''' </summary>
        Public Function FindControl(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Tag As Object = Nothing, Optional ByVal Visible As Object = Nothing, Optional ByVal Recursive As Object = Nothing) As CommandBarButton
            For Each tsItem As ToolStripItem In Strip.Items
                If TypeOf tsItem.Tag Is CommandBarButton AndAlso CType(tsItem.Tag, CommandBarButton).Tag = CStr(Tag) Then
                    Return CType(tsItem.Tag, CommandBarButton)
                End If
            Next
            Return Nothing
        End Function
    End Class

    Public Class CommandBarButton
        Public ReadOnly Button As ToolStripButton
        Public Tag As String
        Public Style As MsoButtonStyle

        Public Sub New(ByVal toolStripButton As ToolStripButton)
            Button = toolStripButton
            Button.Tag = Me
        End Sub

        Public Picture As stdole.IPictureDisp
    End Class

End Namespace
