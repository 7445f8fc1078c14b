Namespace Global.CodeLibrary

    ''' <summary>
    ''' Asks for a password; lblMode tells what it is asked for.
    ''' </summary>
    Partial Public Class frmPassword

        Public Enum Mode
            ''' <summary>Checks the password of a protected node.</summary>
            CheckPass
        End Enum

        Public Sub New(ByVal dlgMode As Mode)
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub

    End Class

End Namespace
