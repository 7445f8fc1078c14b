Imports EnvDTE
Imports Extensibility
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

Public Class AddInTests
    Inherits HostTest

    <Fact>
    Public Sub LoadingRegistersTheCommandAndItsButton()
        ' AddNamedCommand joins the add-in's ProgId and the short name with a dot, so exactly one
        ' command with this full name must exist, plus one button on the Standard bar.
        Assert.Equal("CodeLibVS.Connect.CodeLibVS", frmHost.Dte.Commands.Items.Single().Name)
        Assert.Equal("CodeLibVS", frmHost.StandardBar.Items.OfType(Of ToolStripButton)().Single().Text)
    End Sub

    <Fact>
    Public Sub QueryStatusEnablesOnlyItsOwnCommand()
        Dim cmdTarget As IDTCommandTarget = CType(frmHost.Dte.AddIn.Object, IDTCommandTarget)
        Dim status As vsCommandStatus = vsCommandStatus.vsCommandStatusUnsupported

        cmdTarget.QueryStatus("CodeLibVS.Connect.CodeLibVS", vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusEnabled Or vsCommandStatus.vsCommandStatusSupported, status)

        ' Starting from Latched shows that, for a command that isn't the add-in's, the incoming
        ' bits are kept and only Supported is added.
        status = vsCommandStatus.vsCommandStatusLatched
        cmdTarget.QueryStatus("Other.Command", vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusLatched Or vsCommandStatus.vsCommandStatusSupported, status)

        ' When the caller asks for the command's name text, the status comes back unchanged.
        status = vsCommandStatus.vsCommandStatusUnsupported
        cmdTarget.QueryStatus("CodeLibVS.Connect.CodeLibVS", vsCommandStatusTextWanted.vsCommandStatusTextWantedName, status, Nothing)
        Assert.Equal(vsCommandStatus.vsCommandStatusUnsupported, status)
    End Sub

    <Fact>
    Public Sub ClickingTheButtonOpensTheCodeLibraryWindowOnce()
        ' A readable font but a non-numeric TabIndent makes the restart fail with an
        ' InvalidCastException shown in a message box, and no contents window is made.
        SaveSetting(gVariables.AppName, "Settings", "TextFont", "[Font: Name=DejaVu Sans Mono, Size=14, Units=3, GdiCharSet=1, GdiVerticalFont=False]")
        SaveSetting(gVariables.AppName, "Settings", "TabIndent", "four")
        Dim getShown As Func(Of String) = AnswerMessageBox()
        Restart()
        Assert.StartsWith("System.InvalidCastException", getShown())
        Assert.Null(gVariables.ContentsWindow)

        ' With a numeric TabIndent the click succeeds, and the saved font size 14 and tab indent 8
        ' reach the viewer's editor.
        SaveSetting(gVariables.AppName, "Settings", "TabIndent", "8")
        ctlMain = ClickCodeLibButton()

        Assert.Equal("Code Library", gVariables.ContentsWindow.Caption)
        Assert.True(gVariables.ContentsWindow.Visible)
        Assert.Equal("Code Library", Tree.Nodes.Cast(Of TreeNode)().Single().Text)
        Assert.Equal(New String() {"tbbOpen", "tbbClose", Nothing, "tbbSearch"}, ctlMain.MainToolBar.Buttons.Cast(Of ToolBarButton)().Select(Function(tbb) CStr(tbb.Tag)).ToArray())
        Assert.Equal(New String() {"Close", "Close All"}, ctlMain.CloseButton.DropDownMenu.MenuItems.Cast(Of MenuItem)().Select(Function(mi) mi.Text).ToArray())
        Assert.Same(ctlMain.MainToolBar, ctlMain.SearchComboBox.Parent)
        Assert.False(gVariables.ViewerWindow.Visible)
        Assert.False(gVariables.SearchWindow.Visible)
        Assert.NotNull(ctlMain.SearchControl)
        Assert.Equal(14.0F, Viewer.teText.ActiveTextAreaControl.TextArea.Font.Size)
        Assert.Equal(8, Viewer.teText.TextEditorProperties.TabIndent)
        Assert.Equal(New String() {"VBNET"}, gVariables._Syntax)

        ' A second click after the frame was hidden must reuse the same control and show the
        ' window again without opening another form.
        Dim intForms As Integer = Application.OpenForms.Count
        HostWindowOf(gVariables.ContentsWindow).Frame.Hide()
        Assert.Same(ctlMain, ClickCodeLibButton())
        Assert.True(gVariables.ContentsWindow.Visible)
        Assert.Equal(intForms, Application.OpenForms.Count)
    End Sub

    <Fact>
    Public Sub UnloadingClosesTheWindowsOnlyOnShutdown()
        Dim frmContents As Form = HostWindowOf(gVariables.ContentsWindow).Frame
        Dim custom As Array = New Object() {}
        ' A disconnect other than host shutdown clears ContentsWindow but leaves its frame open
        ' and the command registered.
        CType(frmHost.Dte.AddIn.Object, IDTExtensibility2).OnDisconnection(ext_DisconnectMode.ext_dm_UISetupComplete, custom)
        Assert.Null(gVariables.ContentsWindow)
        Assert.False(frmContents.IsDisposed)
        Assert.Single(frmHost.Dte.Commands.Items)

        ctlMain = ClickCodeLibButton()
        Dim frmFrames() As Form = {HostWindowOf(gVariables.ContentsWindow).Frame, HostWindowOf(gVariables.ViewerWindow).Frame, HostWindowOf(gVariables.SearchWindow).Frame}
        ' Closing the host runs OnBeginShutdown and OnDisconnection with HostShutdown, after which
        ' all three frames, the command, its button and the control are gone.
        frmHost.Close()
        Assert.All(frmFrames, Sub(frm) Assert.True(frm.IsDisposed))
        Assert.Empty(frmHost.Dte.Commands.Items)
        Assert.Empty(frmHost.StandardBar.Items)
        Assert.True(ctlMain.IsDisposed)
    End Sub

    <Fact>
    Public Sub PublicCallsDecompressGiveBitmapsAndLinkWindows()
        ' Deflates a known text so DecompressBase64 can be checked against its base64 form.
        Dim msZip As New IO.MemoryStream
        Using dosZip As New DeflaterOutputStream(msZip)
            Dim bytText() As Byte = Text.Encoding.ASCII.GetBytes("Hello, code library")
            dosZip.Write(bytText, 0, bytText.Length)
        End Using
        Assert.Equal("Hello, code library", CodeLibVS.DecompressBase64(Convert.ToBase64String(msZip.ToArray())))

        Assert.Equal(New Drawing.Size(16, 16), CodeLibVS.GetToolBarBitmap("Find").Size)

        Connect.LinkToMainWindow(gVariables.ViewerWindow, gVariables.applicationObject)
        ' Only the viewer window, not the auto-hiding search window, may end up among the main
        ' window's linked windows.
        HostWindowOf(gVariables.SearchWindow).AutoHides = True
        Connect.LinkToMainWindow(gVariables.SearchWindow, gVariables.applicationObject)
        Assert.Equal({HostWindowOf(gVariables.ViewerWindow).Frame}, frmHost.Dte.MainWindow.LinkedWindows.Items.Select(Function(wnd) wnd.Frame))
    End Sub

End Class
