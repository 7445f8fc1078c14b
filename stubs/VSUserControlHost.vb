' Stand-in for VSUserControlHost.dll, the COM shim that hosts a .NET UserControl in a Visual
' Studio tool window, which can't be had here. The host's CreateToolWindow makes it from its
' ProgId; HostUserControl loads the named control from an assembly and docks it inside.
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace VSUserControlHostLib

    Public Interface IVSUserControlHostCtl
        Function HostUserControl(ByVal assemblyPath As String, ByVal className As String) As Object
    End Interface

    <ProgId("VSUserControlHost.VSUserControlHostCtl")> _
    Public Class VSUserControlHostCtl
        Inherits UserControl
        Implements IVSUserControlHostCtl

        Public Function HostUserControl(ByVal assemblyPath As String, ByVal className As String) As Object Implements IVSUserControlHostCtl.HostUserControl
            Dim ctlHosted As Control = CType(Assembly.LoadFrom(assemblyPath).CreateInstance(className), Control)
            ctlHosted.Dock = DockStyle.Fill
            Controls.Add(ctlHosted)
            Return ctlHosted
        End Function
    End Class

End Namespace
