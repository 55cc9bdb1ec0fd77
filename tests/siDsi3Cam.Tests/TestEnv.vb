Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Fresh settings for the test run: remote mode on (no message boxes) and a folder of its own.
''' </summary>
Public NotInheritable Class TestEnv
    Public Shared ReadOnly Root As String

    Shared Sub New()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Valvinex Inst\Envisage", False)
        Dim settings As New Valvinex.UserSettings()
        settings.RemoteOn = True
        Root = Path.Combine(Path.GetTempPath(), "sidsi3cam-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Root)
    End Sub

    ''' <summary>Runs the set-up above, once.</summary>
    Public Shared Sub Prepare()
    End Sub

    Public Shared Function File(ByVal name As String) As String
        Return Path.Combine(Root, name)
    End Function
End Class
