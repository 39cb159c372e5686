Imports System.IO
''' <summary>
''' A fresh data root laid out as MainWindowM lays it out, with IniFile's path and the log path set
''' as MainWindowM sets them.
''' </summary>
Friend Class TestRoot
    Friend ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "EffectorTest" & Guid.NewGuid().ToString("N"))

    Friend Sub New(sIni As String)
        Directory.CreateDirectory(Path.Combine(sRoot, "Config"))
        Directory.CreateDirectory(Path.Combine(sRoot, "Temp"))
        File.WriteAllText(Path.Combine(sRoot, "Config", "Effector.ini"), sIni)
        IniFile.SetIniFile(sRoot + "\Config\Effector.ini")
        Lua_General.SetLogPath(sRoot + "\Temp\Effector1.txt")
    End Sub

    Friend Function sLog() As String
        Dim sPath As String = Path.Combine(sRoot, "Temp", "Effector1.txt")
        Return If(File.Exists(sPath), File.ReadAllText(sPath), "")
    End Function

    ''' <summary>
    ''' Waits up to five seconds for the log to hold the text.
    ''' </summary>
    Friend Function WaitForLog(sText As String) As Boolean
        For i As Integer = 1 To 50
            If sLog().Contains(sText) Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Friend Function WriteFile(sName As String, sText As String) As String
        Dim sPath As String = Path.Combine(sRoot, sName)
        File.WriteAllText(sPath, sText)
        Return sPath
    End Function
End Class
