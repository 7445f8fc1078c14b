''' <summary>
''' Values shared by Connect and the add-in's windows.
''' </summary>
Module gVariables

    Public applicationObject As EnvDTE._DTE
    Public addInInstance As EnvDTE.AddIn

    Public ContentsWindow As EnvDTE.Window
    Public ViewerWindow As EnvDTE.Window
    Public SearchWindow As EnvDTE.Window
    Public ContentsCaption As String = "Code Library"
    Public ViewerCaption As String = "Code Library Viewer"
    Public SearchCaption As String = "Code Library Search"
    Public Caption As String

    Public _CodeLibVS As CodeLibVS
    Public collTabPages As Collection
    Public curTabPage As ChildPage
    ''' <summary>Name (tab text) and path of the current code library.</summary>
    Public strMDB As String = ""
    Public mdbPath As String = ""
    ''' <summary>Lies beside the add-in; its folder holds the syntax mode folder "modes".</summary>
    Public xmlPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "CodeLibVS.xml")
    Public _Syntax() As String

    ''' <summary>Registry section of GetSetting and SaveSetting.</summary>
    Public AppName As String = "CodeLibVS"
    Public fileLVI As ListViewItem
    Public isProcessing As Boolean

    Public OleDbComm As System.Data.OleDb.OleDbCommand
    Public OleDbReader As System.Data.OleDb.OleDbDataReader

    ''' <summary>
    ''' Per library name, what follows the path in its connection string (the database
    ''' password part; empty for a library without one).
    ''' </summary>
    Public htPassword As New Hashtable
    Public strProvider As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="

    Public EncKey As String = "CodeLibVS"

    ''' <summary>
    ''' The encoding node passwords are stored in: each character of the text, combined with
    ''' the key's character at that place, as four hex digits.
    ''' </summary>
    Public Function ConvEnc(ByVal strText As String, ByVal strKey As String) As String
        Dim sbResult As New System.Text.StringBuilder
        For intTemp As Integer = 0 To strText.Length - 1
            sbResult.Append((AscW(strText(intTemp)) Xor AscW(strKey(intTemp Mod strKey.Length))).ToString("X4"))
        Next
        Return sbResult.ToString()
    End Function

End Module
