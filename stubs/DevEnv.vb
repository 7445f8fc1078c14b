' Stand-in for Visual Studio, the host program that loads the add-in, which can't be had
' here. It does the host's part and no more: a main window whose toolbar is the "Standard"
' command bar and a status bar; it creates the add-in's Connect, calls OnConnection and
' OnStartupComplete, runs a command's QueryStatus and Exec when its button is clicked, opens
' tool windows, and calls OnBeginShutdown and OnDisconnection when the main window closes.
' EnvDTE's COM interfaces are handed out through InterfaceProxy over plain classes that hold
' only the members the add-in calls.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports EnvDTE
Imports Extensibility
Imports Microsoft.Office.Core

Namespace DevEnv

    Public Module Program
        ''' <summary>
        ''' Usage: DevEnv.exe AddInAssembly.dll Namespace.ConnectClass, the two names that an
        ''' add-in's registration gives.
        ''' </summary>
        Public Sub Main(ByVal args() As String)
            Dim frmMain As New MainWindow
            frmMain.LoadAddIn(Assembly.LoadFrom(args(0)).CreateInstance(args(1)))
            Application.Run(frmMain)
        End Sub
    End Module

    Public Class MainWindow
        Inherits Form

        Public ReadOnly Dte As New Dte
        Public ReadOnly StandardBar As New ToolStrip With {.Name = "Standard"}
        Private _custom As Array = New Object() {}

        Public Sub New()
            Text = "Visual Studio"
            Size = New Size(800, 500)
            Controls.Add(StandardBar)
            Controls.Add(Dte.StatusBar)
            Dte.CommandBars.Add(New CommandBar(StandardBar))
            Dte.MainWindow = New HostWindow(Me)
        End Sub

        ''' <summary>
        ''' Connects the add-in object as a startup load; its ProgId names its commands.
        ''' </summary>
        Public Sub LoadAddIn(ByVal addInObject As Object)
            Dim strProgId As String = CType(Attribute.GetCustomAttribute(addInObject.GetType(), GetType(ProgIdAttribute)), ProgIdAttribute).Value
            Dte.AddIn = New HostAddIn With {.Object = addInObject, .ProgID = strProgId}
            With CType(addInObject, IDTExtensibility2)
                .OnConnection(InterfaceProxy.Wrap(Dte, GetType(_DTE)), ext_ConnectMode.ext_cm_Startup, InterfaceProxy.Wrap(Dte.AddIn, GetType(AddIn)), _custom)
                .OnStartupComplete(_custom)
            End With
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            If Not Dte.AddIn Is Nothing Then
                With CType(Dte.AddIn.Object, IDTExtensibility2)
                    .OnBeginShutdown(_custom)
                    .OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
                End With
                Dte.AddIn = Nothing
            End If
            MyBase.OnFormClosing(e)
        End Sub
    End Class

    Public Class Dte
        Public ReadOnly Commands As New HostCommands
        Public ReadOnly CommandBars As New _CommandBars
        Public ReadOnly Windows As New HostWindows
        Public ReadOnly StatusBar As New HostStatusBar
        Public MainWindow As HostWindow
        Public AddIn As HostAddIn
    End Class

    Public Class HostAddIn
        Public [Object] As Object
        Public ProgID As String
    End Class

    Public Class HostCommands
        Public ReadOnly Items As New List(Of HostCommand)

        ''' <summary>
        ''' The command's full name is the add-in's ProgId, a dot and the short name.
        ''' </summary>
        Public Function AddNamedCommand(ByVal AddInInstance As HostAddIn, ByVal Name As String, ByVal ButtonText As String, ByVal Tooltip As String, ByVal MSOButton As Boolean, ByVal Bitmap As Integer, ByRef ContextUIGUIDs As Object(), ByVal vsCommandDisabledFlagsValue As Integer) As HostCommand
            Dim cmdNew As New HostCommand With {.Name = AddInInstance.ProgID & "." & Name, .ButtonText = ButtonText, .Tooltip = Tooltip, .AddIn = AddInInstance, .Commands = Me}
            Items.Add(cmdNew)
            Return cmdNew
        End Function

        Public Function Item(ByVal index As Object, ByVal ID As Integer) As HostCommand
            Dim cmdFound As HostCommand = Items.Find(Function(cmd) cmd.Name = CStr(index))
            If cmdFound Is Nothing Then Throw New ArgumentException("The command " & CStr(index) & " does not exist.")
            Return cmdFound
        End Function
    End Class

    Public Class HostCommand
        Public Name, ButtonText, Tooltip As String
        Public AddIn As HostAddIn
        Public Commands As HostCommands
        Public ReadOnly Buttons As New List(Of ToolStripButton)

        Public Function AddControl(ByVal Owner As CommandBar, ByVal Position As Integer) As Object
            Dim tsbButton As New ToolStripButton(ButtonText) With {.ToolTipText = Tooltip}
            AddHandler tsbButton.Click, AddressOf Button_Click
            Owner.Strip.Items.Insert(Position, tsbButton)
            Buttons.Add(tsbButton)
            Return New CommandBarButton(tsbButton)
        End Function

        Public Sub Delete()
            For Each tsbButton As ToolStripButton In Buttons
                tsbButton.Owner.Items.Remove(tsbButton)
            Next
            Commands.Items.Remove(Me)
        End Sub

        ''' <summary>
        ''' Runs the command as Visual Studio does: Exec only when QueryStatus says it is enabled.
        ''' </summary>
        Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            Dim cmdTarget As IDTCommandTarget = CType(AddIn.Object, IDTCommandTarget)
            Dim status As vsCommandStatus = vsCommandStatus.vsCommandStatusUnsupported
            cmdTarget.QueryStatus(Name, vsCommandStatusTextWanted.vsCommandStatusTextWantedNone, status, Nothing)
            If (status And vsCommandStatus.vsCommandStatusEnabled) <> 0 Then
                cmdTarget.Exec(Name, vsCommandExecOption.vsCommandExecOptionDoDefault, Nothing, Nothing, False)
            End If
        End Sub
    End Class

    Public Class HostWindows
        ''' <summary>
        ''' Opens a hidden tool window holding the control made from progId, handed back
        ''' through DocObj.
        ''' </summary>
        Public Function CreateToolWindow(ByVal AddInInst As HostAddIn, ByVal ProgID As String, ByVal Caption As String, ByVal GuidPosition As String, ByRef DocObj As Object) As HostWindow
            Dim ctlDoc As Control = CType(CreateObject(ProgID), Control)
            Dim frmTool As New Form With {.Text = Caption, .ShowInTaskbar = False, .Size = New Size(500, 400)}
            ctlDoc.Dock = DockStyle.Fill
            frmTool.Controls.Add(ctlDoc)
            DocObj = ctlDoc
            ' As in Visual Studio, the user closing a tool window only hides it.
            AddHandler frmTool.FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                                e.Cancel = True
                                                frmTool.Hide()
                                            End Sub
            Return New HostWindow(frmTool)
        End Function
    End Class

    Public Class HostWindow
        Public ReadOnly Frame As Form
        Public AutoHides As Boolean
        Public ReadOnly LinkedWindows As New HostLinkedWindows

        Public Sub New(ByVal frmFrame As Form)
            Frame = frmFrame
        End Sub

        Public Property Visible() As Boolean
            Get
                Return Frame.Visible
            End Get
            Set(ByVal Value As Boolean)
                Frame.Visible = Value
            End Set
        End Property

        Public Property Caption() As String
            Get
                Return Frame.Text
            End Get
            Set(ByVal Value As String)
                Frame.Text = Value
            End Set
        End Property

        ''' <summary>
        ''' Closes the frame but leaves the hosted control undisposed: the add-in disposes its own.
        ''' </summary>
        Public Sub Close(ByVal SaveChanges As vsSaveChanges)
            Frame.Controls.Clear()
            Frame.Dispose()
        End Sub
    End Class

    Public Class HostLinkedWindows
        Public ReadOnly Items As New List(Of HostWindow)

        Public Sub Add(ByVal Window As HostWindow)
            Items.Add(Window)
        End Sub
    End Class

    Public Class HostStatusBar
        Inherits StatusStrip

        Public ReadOnly Label As New ToolStripStatusLabel
        Public ReadOnly ProgressBar As New ToolStripProgressBar With {.Visible = False}

        Public Sub New()
            Items.AddRange(New ToolStripItem() {Label, ProgressBar})
        End Sub

        Public Sub Progress(ByVal InProgress As Boolean, ByVal Label As String, ByVal AmountCompleted As Integer, ByVal Total As Integer)
            Me.Label.Text = Label
            ProgressBar.Visible = InProgress
            ProgressBar.Maximum = Math.Max(Total, 1)
            ProgressBar.Value = Math.Min(AmountCompleted, ProgressBar.Maximum)
        End Sub
    End Class

    ''' <summary>
    ''' Hands out a plain stand-in as a COM interface of EnvDTE: each call is forwarded by name
    ''' to the stand-in's method, property or field; a returned stand-in is wrapped in the
    ''' interface type the call returns, and a wrapped argument is unwrapped.
    ''' </summary>
    Public Class InterfaceProxy
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Public ReadOnly Target As Object
        Private ReadOnly _interfaceType As Type

        Private Sub New(ByVal objTarget As Object, ByVal interfaceType As Type)
            MyBase.New(GetType(MarshalByRefObject))
            Target = objTarget
            _interfaceType = interfaceType
        End Sub

        Public Shared Function Wrap(ByVal objTarget As Object, ByVal interfaceType As Type) As Object
            Return New InterfaceProxy(objTarget, interfaceType).GetTransparentProxy()
        End Function

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim mcmCall As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Dim args() As Object = mcmCall.Args
            For intArg As Integer = 0 To args.Length - 1
                If RemotingServices.IsTransparentProxy(args(intArg)) AndAlso TypeOf RemotingServices.GetRealProxy(args(intArg)) Is InterfaceProxy Then
                    args(intArg) = CType(RemotingServices.GetRealProxy(args(intArg)), InterfaceProxy).Target
                End If
            Next

            Dim strName As String = mcmCall.MethodName
            Dim bfFlags As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.InvokeMethod
            If strName.StartsWith("get_") Then
                bfFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.GetProperty Or BindingFlags.GetField
                strName = strName.Substring(4)
            ElseIf strName.StartsWith("set_") Then
                bfFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.SetProperty Or BindingFlags.SetField
                strName = strName.Substring(4)
            End If

            Try
                Dim objReturn As Object = Target.GetType().InvokeMember(strName, bfFlags, Nothing, Target, args)
                Dim typReturn As Type = CType(mcmCall.MethodBase, MethodInfo).ReturnType
                If Not objReturn Is Nothing AndAlso typReturn.IsInterface AndAlso Not typReturn.IsInstanceOfType(objReturn) Then
                    objReturn = Wrap(objReturn, typReturn)
                End If
                Return New ReturnMessage(objReturn, args, args.Length, mcmCall.LogicalCallContext, mcmCall)
            Catch ex As TargetInvocationException
                Return New ReturnMessage(ex.InnerException, mcmCall)
            End Try
        End Function

        Public Property TypeName() As String Implements IRemotingTypeInfo.TypeName
            Get
                Return _interfaceType.FullName
            End Get
            Set(ByVal Value As String)
            End Set
        End Property

        Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return fromType.IsAssignableFrom(_interfaceType)
        End Function
    End Class

End Namespace
