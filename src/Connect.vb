Imports Extensibility
Imports EnvDTE
Imports Microsoft.Office.Core
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' The object for implementing an Add-in.
''' </summary>
''' <seealso class='IDTExtensibility2' />
<GuidAttribute("535DCB1D-59B6-4564-9228-DE69EDE7516B"), ProgId("CodeLibVS.Connect")> Public Class Connect
    Implements IDTExtensibility2, IDTCommandTarget

    ''' <summary>
    ''' Implements the constructor for the Add-in object.
    ''' Place your initialization code within this method.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Implements the OnConnection method of the IDTExtensibility2 interface.
    ''' Receives notification that the Add-in is being loaded.
    ''' </summary>
    ''' <param term='application'>
    ''' Root object of the host application.
    ''' </param>
    ''' <param term='connectMode'>
    ''' Describes how the Add-in is being loaded.
    ''' </param>
    ''' <param term='addInInst'>
    ''' Object representing this Add-in.
    ''' </param>
    ''' <seealso class='IDTExtensibility2' />
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements IDTExtensibility2.OnConnection
        ' Host and add-in objects go into shared gVariables so the other windows and Exec can
        ' reach them.
        gVariables.applicationObject = CType(application, EnvDTE._DTE)
        gVariables.addInInstance = CType(addInInst, EnvDTE.AddIn)
        ' The toolbar button is only set up on startup or after-startup loads. Other connect
        ' modes skip it.
        If connectMode = ext_ConnectMode.ext_cm_AfterStartup OrElse connectMode = ext_ConnectMode.ext_cm_Startup Then
            Dim contextGUIDS As Object() = New Object() {}
            Dim commands As EnvDTE.Commands = gVariables.applicationObject.Commands
            Dim commandbars As _CommandBars = gVariables.applicationObject.CommandBars
            Try
                Dim cbStandard As CommandBar = commandbars.Item("Standard")

                'Add to control
                Dim cb As CommandBarButton
                ' The current control count is the insert position, so the button goes after
                ' the existing controls.
                Dim cntrl As Integer = cbStandard.Controls.Count

                'See if a command button is already present that was added by this add-in
                cb = CType(cbStandard.FindControl(, , "CodeLibVS", , ), CommandBarButton)

                If cb Is Nothing Then
                    'If the button has not yet been added, create it within a new command
                    Dim ToolTip As String = "Executes the command for Code Library"
                    ' The full command name becomes "CodeLibVS.Connect.CodeLibVS", built from
                    ' this ProgId and the short name. QueryStatus, Exec and OnDisconnection
                    ' match that exact string.
                    Dim cmdButton As EnvDTE.Command = commands.AddNamedCommand(gVariables.addInInstance, "CodeLibVS", "CodeLibVS", ToolTip, True, 0, contextGUIDS, 3)

                    'Create a bitmap
                    Dim bmpButton As New Bitmap(16, 16)

                    'Draw the button image onto the new bitmap
                    Dim g As Graphics = Graphics.FromImage(bmpButton)
                    ' Fills the 16x16 canvas with the toolbar colour first, so any pixels the
                    ' image leaves uncovered match the toolbar background.
                    g.Clear(System.Drawing.SystemColors.Control)
                    ' Embedded resource, looked up relative to this type's namespace. Renaming
                    ' the file or namespace breaks the lookup.
                    g.DrawImage(New Bitmap(Me.GetType(), "CodeLib.bmp"), 0, 0)
                    g.Dispose()

                    'Now add the command to the Standard toolbar as a Command Button
                    cb = CType(cmdButton.AddControl(cbStandard, cntrl), CommandBarButton)
                    cb.Style = MsoButtonStyle.msoButtonIcon
                    ' CommandBar buttons take an IPictureDisp, not a .NET Bitmap, hence the
                    ' converter.
                    cb.Picture = ImageConverter.ToPictureDisp(bmpButton)

                    'Set the tag name for the command
                    cb.Tag = "CodeLibVS"

                    'Free up resources used by the bitmap
                    bmpButton.Dispose()
                End If

            Catch ex As System.Exception
                'This may happen in VB Express, in which case we cannot use a dynamic 
                'menu bar everything must be via the VS Add-ins menu
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Implements the OnDisconnection method of the IDTExtensibility2 interface.
    ''' Receives notification that the Add-in is being unloaded.
    ''' </summary>
    ''' <param term='disconnectMode'>
    ''' Describes how the Add-in is being unloaded.
    ''' </param>
    ''' <param term='custom'>
    ''' Array of parameters that are host application specific.
    ''' </param>
    ''' <seealso class='IDTExtensibility2' />
    Public Sub OnDisconnection(ByVal disconnectMode As ext_DisconnectMode, ByRef custom As System.Array) Implements IDTExtensibility2.OnDisconnection
        ' Windows are closed and the command deleted only on host shutdown or user unload. The
        ' window references are cleared below in every mode.
        Select Case disconnectMode
            Case ext_DisconnectMode.ext_dm_HostShutdown, ext_DisconnectMode.ext_dm_UserClosed
                If Not gVariables.ViewerWindow Is Nothing Then
                    gVariables.ViewerWindow.Close(vsSaveChanges.vsSaveChangesYes)
                End If
                If Not gVariables.SearchWindow Is Nothing Then
                    gVariables.SearchWindow.Close(vsSaveChanges.vsSaveChangesYes)
                End If
                If Not gVariables.ContentsWindow Is Nothing Then
                    gVariables.ContentsWindow.Close(vsSaveChanges.vsSaveChangesYes)
                End If

                'Remove the command
                Try
                    Dim commands As EnvDTE.Commands = gVariables.applicationObject.Commands
                    Dim cmdCommand As EnvDTE.Command = commands.Item("CodeLibVS.Connect.CodeLibVS", 1)

                    If Not cmdCommand Is Nothing Then
                        ' Own Try, so a failed Delete still lets the hosted control be
                        ' disposed.
                        Try
                            cmdCommand.Delete()
                        Catch ex As System.Exception
                        End Try
                    End If

                    If Not gVariables._CodeLibVS Is Nothing Then
                        Try
                            gVariables._CodeLibVS.Dispose()
                        Catch ex As System.Exception
                        End Try
                        gVariables._CodeLibVS = Nothing
                    End If
                Catch ex As System.Exception
                Finally
                    ' Runs whether or not the removal above throws.
                    GC.Collect()
                End Try
        End Select

        ' Cleared in every mode so a later Exec creates new windows instead of showing old
        ' ones.
        gVariables.ViewerWindow = Nothing
        gVariables.SearchWindow = Nothing
        gVariables.ContentsWindow = Nothing

    End Sub

    ''' <summary>
    ''' Implements the QueryStatus method of the IDTCommandTarget interface. This is called when the command's 
    ''' availability is updated
    ''' </summary>
    ''' <param term='commandName'>
    ''' The name of the command to determine state for.
    ''' </param>
    ''' <param term='neededText'>
    ''' Text that is needed for the command.
    ''' </param>
    ''' <param term='status'>
    ''' The state of the command in the user interface.
    ''' </param>
    ''' <param term='commandText'>
    ''' Text requested by the neededText parameter.
    ''' </param>
    ''' <seealso class='Exec' />
    Public Sub QueryStatus(ByVal commandName As String, ByVal neededText As vsCommandStatusTextWanted, ByRef status As vsCommandStatus, ByRef commandText As Object) Implements IDTCommandTarget.QueryStatus
        ' Status is only set when no text is requested. For this add-in's command it becomes
        ' Enabled Or Supported. Other names keep their incoming status with Supported added.
        If neededText = vsCommandStatusTextWanted.vsCommandStatusTextWantedNone Then
            If commandName = "CodeLibVS.Connect.CodeLibVS" Then
                status = vsCommandStatus.vsCommandStatusEnabled
            End If
            status = status Or vsCommandStatus.vsCommandStatusSupported
        End If
    End Sub

    'Link your tool window to the main window
    Public Shared Sub LinkToMainWindow(ByVal Win As EnvDTE.Window, ByVal applicationObject As _DTE)
        ' Docks the window into the main window's linked group, unless it is set to auto-hide
        ' or there is no linked group.
        Dim mainWin As EnvDTE.Window = applicationObject.MainWindow

        Dim linkedWin As LinkedWindows = mainWin.LinkedWindows
        If Not linkedWin Is Nothing Then
            If Not Win.AutoHides Then
                linkedWin.Add(Win)
            End If
        End If
    End Sub

    Public Sub Exec(ByVal commandName As String, ByVal executeOption As vsCommandExecOption, ByRef varIn As Object, ByRef varOut As Object, ByRef handled As Boolean) Implements IDTCommandTarget.Exec
        ' Stays False unless this add-in's command is run and its window is shown.
        handled = False
        Dim ContentsWindowControlDocAsObject As Object

        If executeOption = vsCommandExecOption.vsCommandExecOptionDoDefault Then
            If commandName = "CodeLibVS.Connect.CodeLibVS" Then
                ' A second click only re-shows the existing window rather than creating
                ' another.
                If Not gVariables.ContentsWindow Is Nothing Then
                    gVariables.ContentsWindow.Visible = True
                    handled = True
                    Return
                End If

                ContentsWindowControlDocAsObject = Nothing
                Dim HasRun As Boolean = False
                ' Runs at most twice: once normally and once more after the first
                ' NotImplementedException. Any other exception, or a second
                ' NotImplementedException, shows a message and returns with handled False.
                While True
                    Try
                        Try
                            gVariables.ContentsWindow = gVariables.applicationObject.Windows.CreateToolWindow(gVariables.addInInstance, "VSUserControlHost.VSUserControlHostCtl", gVariables.ContentsCaption, "{B9EFBFB4-7481-4c5d-AD6C-28EA3BF37488}", ContentsWindowControlDocAsObject)
                        Catch ex2 As System.Exception
                            ' If the host control cannot be created, VSUserControlHost.dll is
                            ' registered silently and creation is tried once more. The Start
                            ' result is not checked; a second failure reaches the outer Catch.
                            Dim myRegProcess As New System.Diagnostics.Process
                            myRegProcess.StartInfo.FileName = "regsvr32"
                            myRegProcess.StartInfo.Arguments = "/s VSUserControlHost.dll"
                            myRegProcess.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                            myRegProcess.Start()
                            ' Waits for the registration to finish before the retry.
                            myRegProcess.WaitForExit()
                            myRegProcess.Dispose()
                            'Now that registration is done try again
                            gVariables.ContentsWindow = gVariables.applicationObject.Windows.CreateToolWindow(gVariables.addInInstance, "VSUserControlHost.VSUserControlHostCtl", gVariables.ContentsCaption, "{B9EFBFB4-7481-4c5d-AD6C-28EA3BF37488}", ContentsWindowControlDocAsObject)
                        End Try

                        gVariables.ContentsWindow.Visible = True

                        Dim ContentsWindowControlDoc As VSUserControlHostLib.IVSUserControlHostCtl = CType(ContentsWindowControlDocAsObject, VSUserControlHostLib.IVSUserControlHostCtl)
                        ' Loads type "CodeLibVS.CodeLibVS" from this assembly into the host.
                        ' The cast below fails if that type is renamed or moved.
                        ContentsWindowControlDocAsObject = ContentsWindowControlDoc.HostUserControl(System.Reflection.Assembly.GetExecutingAssembly().Location, "CodeLibVS.CodeLibVS")
                        gVariables._CodeLibVS = CType(ContentsWindowControlDocAsObject, CodeLibVS)
                        gVariables.ContentsWindow.Visible = True
                        gVariables._CodeLibVS.CreateToolWindows()
                    Catch ex As NotImplementedException
                        ' A window made before the failure is closed, so that neither the retry
                        ' nor a later click is left with it.
                        If Not gVariables.ContentsWindow Is Nothing Then
                            gVariables.ContentsWindow.Close(vsSaveChanges.vsSaveChangesNo)
                        End If
                        gVariables.ContentsWindow = Nothing
                        If Not HasRun Then
                            HasRun = True
                            Continue While
                        End If
                        MessageBox.Show(ex.ToString())
                        handled = False
                        Return
                    Catch ex As System.Exception
                        If Not gVariables.ContentsWindow Is Nothing Then
                            gVariables.ContentsWindow.Close(vsSaveChanges.vsSaveChangesNo)
                        End If
                        gVariables.ContentsWindow = Nothing
                        MessageBox.Show(ex.ToString())
                        handled = False
                        Return
                    End Try
                    Exit While
                End While
                handled = True
            End If
        End If
    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements IDTExtensibility2.OnAddInsUpdate
    End Sub

    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements IDTExtensibility2.OnBeginShutdown
        ' Clears the same references, so a following host-shutdown OnDisconnection finds them
        ' Nothing and does not close them twice.
        If Not gVariables.ViewerWindow Is Nothing Then
            gVariables.ViewerWindow.Close(vsSaveChanges.vsSaveChangesYes)
        End If

        If Not gVariables.SearchWindow Is Nothing Then
            gVariables.SearchWindow.Close(vsSaveChanges.vsSaveChangesYes)
        End If

        If Not gVariables.ContentsWindow Is Nothing Then
            gVariables.ContentsWindow.Close(vsSaveChanges.vsSaveChangesYes)
        End If
        gVariables.ViewerWindow = Nothing
        gVariables.SearchWindow = Nothing
        gVariables.ContentsWindow = Nothing
    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements IDTExtensibility2.OnStartupComplete
    End Sub

End Class

' ImageConverter class is used to convert an Image into 
' IPictureDisp so that the button can display it.
Public Class ImageConverter
    Inherits System.Windows.Forms.AxHost

    ''' <summary>
    ''' Friend constructor: the class is only used through its shared members, which reach
    ''' AxHost's protected picture conversion helpers.
    ''' </summary>
    Friend Sub New()
        MyBase.New("63109182-966B-4e3c-A8B2-8BC4A88D221C")
    End Sub

    ''' <summary>
    ''' Turns a System.Drawing image into the OLE picture type that CommandBar buttons need.
    ''' </summary>
    Public Shared Function ToPictureDisp(ByVal image As System.Drawing.Image) As stdole.IPictureDisp
        Return CType(AxHost.GetIPictureDispFromPicture(image), stdole.IPictureDisp)
    End Function

    Public Shared Function ToImage(ByVal picture As stdole.IPictureDisp) As System.Drawing.Image
        Return AxHost.GetPictureFromIPicture(picture)
    End Function
End Class
