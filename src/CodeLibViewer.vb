Imports System.Runtime.InteropServices

''' <summary>
''' The viewer tool window: tabRoot holds one ChildPage per open library, tabLeft the code,
''' notes, files, references and child items of the selected item.
''' </summary>
<Runtime.InteropServices.ProgId("CodeLibVS.CodeLibViewer"), Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual), Runtime.InteropServices.Guid("1D995D07-CD8F-4843-9BCE-558800A614CB")> Partial Public Class CodeLibViewer

    ''' <summary>
    ''' Raised by a double-click on a child item in lvItems.
    ''' </summary>
    Public Event lvDoubleClick(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub lvItems_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvItems.DoubleClick
        RaiseEvent lvDoubleClick(sender, e)
    End Sub

End Class
