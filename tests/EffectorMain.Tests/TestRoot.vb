Imports System.IO

''' <summary>
''' A fresh data root laid out as MainWindowM lays it out, with IniFile's path and the log path set
''' as MainWindowM sets them.
''' </summary>
Friend Class TestRoot
    Friend ReadOnly sRoot As String = Path.Combine(Path.GetTempPath(), "EffectorTest" & Guid.NewGuid().ToString("N"))

    Friend Delegate Function CheckAsync(ByRef bHasExited As Boolean, ByRef nExitCode As Integer) As Boolean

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

    ''' <summary>
    ''' A program that writes its arguments, one a line, to its own path plus ".args" and exits with
    ''' 3; it first sleeps 30 s when its second argument is "slow".
    ''' </summary>
    Friend Function WriteTool() As String
        Dim sPath As String = WriteFile("tool.sh", "#!/bin/sh
printf '%s\n' ""$@"" > ""$0.args""
[ ""$2"" = slow ] && sleep 30
exit 3
")
        Process.Start("chmod", "+x " & sPath).WaitForExit()
        Return sPath
    End Function

    ''' <summary>
    ''' Polls an async run for up to five seconds and gives its exit code, or -1 if it has not exited.
    ''' </summary>
    Friend Shared Function WaitForExitCode(Check As CheckAsync) As Integer
        Dim bHasExited As Boolean = False
        Dim nExitCode As Integer = -1
        For i As Integer = 1 To 50
            If Check(bHasExited, nExitCode) AndAlso bHasExited Then Return nExitCode
        Next
        Return -1
    End Function
End Class
