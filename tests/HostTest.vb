Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports DevEnv

''' <summary>
''' Each test starts the Visual Studio stand-in with the add-in and clicks its button, as a
''' user does, with the add-in's settings cleared first; the host is closed after the test.
''' </summary>
Public MustInherit Class HostTest
    Implements IDisposable

    Protected frmHost As MainWindow
    Protected ctlMain As CodeLibVS
    Private ReadOnly _watchers As New List(Of Timer)

    Protected Sub New()
        Registry.CurrentUser.DeleteSubKeyTree("Software\VB and VBA Program Settings\" & gVariables.AppName, False)
        frmHost = StartHost()
        ctlMain = ClickCodeLibButton()
    End Sub

    Protected Shared Function StartHost() As MainWindow
        Dim frmNew As New MainWindow
        frmNew.Show()
        frmNew.LoadAddIn(New Connect())
        Return frmNew
    End Function

    ''' <summary>
    ''' Closes the host, which unloads the add-in, and starts it again as the next session.
    ''' </summary>
    Protected Sub Restart()
        frmHost.Close()
        frmHost = StartHost()
        ctlMain = ClickCodeLibButton()
    End Sub

    Protected Function ClickCodeLibButton() As CodeLibVS
        frmHost.StandardBar.Items.OfType(Of ToolStripButton)().Single(Function(tsb) tsb.Text = "CodeLibVS").PerformClick()
        Application.DoEvents()
        Return gVariables._CodeLibVS
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _watchers.ForEach(Sub(tmrWatch) tmrWatch.Dispose())
        frmHost.Close()
    End Sub

    ''' <summary>The host's window behind the EnvDTE.Window that the add-in holds.</summary>
    Protected Shared Function HostWindowOf(ByVal wndTool As EnvDTE.Window) As HostWindow
        Return CType(CType(Runtime.Remoting.RemotingServices.GetRealProxy(wndTool), InterfaceProxy).Target, HostWindow)
    End Function

    Protected ReadOnly Property Viewer() As CodeLibViewer
        Get
            Return ctlMain.ViewerControl
        End Get
    End Property

    Protected ReadOnly Property Tree() As TreeView
        Get
            Return ctlMain.CodeItemsTree
        End Get
    End Property

    ''' <summary>
    ''' Makes a code library from stubs/Sample.sql and the extra SQL, with the sqlite3 program
    ''' as the README does.
    ''' </summary>
    Protected Shared Function MakeLibrary(ByVal strName As String, Optional ByVal strExtraSql As String = "") As String
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "codelibvs-tests")
        Dim strPath As String = Path.Combine(strFolder, strName & ".mdb")
        Directory.CreateDirectory(strFolder)
        File.Delete(strPath)
        Using prcSqlite As Process = Process.Start(New ProcessStartInfo("sqlite3", """" & strPath & """") With {.RedirectStandardInput = True, .UseShellExecute = False})
            prcSqlite.StandardInput.Write(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "Sample.sql")) & strExtraSql)
            prcSqlite.StandardInput.Close()
            prcSqlite.WaitForExit()
        End Using
        Return strPath
    End Function

    ''' <summary>
    ''' Answers the next password dialog with the text, or cancels it when the text is Nothing.
    ''' </summary>
    Protected Sub AnswerPassword(ByVal strPassword As String)
        WhenShown(Function(frm) TypeOf frm Is CodeLibrary.frmPassword,
                  Sub(frm)
                      With CType(frm, CodeLibrary.frmPassword)
                          If strPassword Is Nothing Then
                              .btnCancel.PerformClick()
                          Else
                              .txtNewPass.Text = strPassword
                              .btnOK.PerformClick()
                          End If
                      End With
                  End Sub)
    End Sub

    Protected Function NodeOf(ByVal strLibrary As String, ByVal intID As Integer) As TreeNode
        Return CType(CType(gVariables.collTabPages(strLibrary), ChildPage).CurNodeKeys(CStr(intID)), TreeNode)
    End Function

    Protected Sub ClickToolBarButton(ByVal tbbButton As ToolBarButton)
        GetType(ToolBar).GetMethod("OnButtonClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(ctlMain.MainToolBar, New Object() {New ToolBarButtonClickEventArgs(tbbButton)})
    End Sub

    ''' <summary>
    ''' Raises a control's event through its protected On method, as Windows Forms does for
    ''' the user's input.
    ''' </summary>
    Protected Shared Sub Raise(ByVal ctlTarget As Control, ByVal strOnMethod As String, ByVal e As EventArgs)
        ctlTarget.GetType().GetMethod(strOnMethod, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {e.GetType()}, Nothing).Invoke(ctlTarget, New Object() {e})
    End Sub

    ''' <summary>
    ''' Answers the first visible form that fits once the modal loop that shows it runs.
    ''' </summary>
    Protected Sub WhenShown(ByVal fits As Func(Of Form, Boolean), ByVal answer As Action(Of Form))
        Dim tmrWatch As New Timer With {.Interval = 50}
        _watchers.Add(tmrWatch)
        AddHandler tmrWatch.Tick, Sub()
                                      Dim frmFound As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(frm) frm.Visible AndAlso fits(frm))
                                      If frmFound Is Nothing Then Return
                                      tmrWatch.Dispose()
                                      answer(frmFound)
                                  End Sub
        tmrWatch.Start()
    End Sub

    ''' <summary>
    ''' Closes the next message box with its first button and returns a function that gives
    ''' its text ("" while none was shown).
    ''' </summary>
    Protected Function AnswerMessageBox() As Func(Of String)
        Dim strShown As String = ""
        WhenShown(Function(frm) frm.GetType().Name = "MessageBoxForm",
                  Sub(frm)
                      strShown = CStr(frm.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm))
                      CType(frm.GetType().GetField("buttons", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(frm), Button())(0).PerformClick()
                  End Sub)
        Return Function() strShown
    End Function

End Class
