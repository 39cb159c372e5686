''' <summary>
''' Launches an external program with no window and no redirected streams, passing a literal 1
''' followed by the two given strings, each wrapped in double quotes. ExecProcess blocks, polling
''' until the child exits or about 30 seconds pass, and kills it on timeout. ExecProcessAsync
''' returns at once and keeps the child in the module field, first killing and disposing any earlier
''' child still held there. CheckExecProcessAsync then reports that child's exit state each time it
''' is polled, so only one asynchronous child is tracked at a time.
''' </summary>
Module ExecProcessManager

    ''' <summary>
    ''' Nothing until ExecProcessAsync first runs; after that it always holds the most recently
    ''' started asynchronous child.
    ''' </summary>
    Private m_ExecProcess As Process

    Friend Function ExecProcess(ByVal sFileName As String, ByVal sMainLuaPath As String, ByVal sArguments As String) As Boolean
        ExecProcess = True
        Dim bckProc As Process = New Process
        bckProc.StartInfo.FileName = sFileName
        bckProc.StartInfo.RedirectStandardInput = False
        bckProc.StartInfo.RedirectStandardOutput = False
        bckProc.StartInfo.Arguments = 1.ToString & " " & Chr(34) & sMainLuaPath & Chr(34) & " " & Chr(34) & sArguments & Chr(34)
        bckProc.StartInfo.UseShellExecute = False
        bckProc.StartInfo.CreateNoWindow = True
        Dim nCont As Integer = 0
        ' metto un'attesa max massima di 30 secondi
        If bckProc.Start() Then
            Do Until bckProc.HasExited
                ' 300 checks, with a 100 ms sleep after each, bound the wait to roughly 30
                ' seconds. Only this timeout path makes the result False.
                If nCont >= 300 Then
                    ExecProcess = False
                    bckProc.Kill()
                    Exit Do
                End If
                Threading.Thread.Sleep(100)
                nCont += 1
            Loop
        End If
        bckProc.Dispose()
    End Function

    Friend Function ExecProcessAsync(ByVal sFileName As String, ByVal sMainLuaPath As String, ByVal sArguments As String) As Boolean
        ' se la precedente esecuzione non è terminata la termino
        If Not IsNothing(m_ExecProcess) Then
            If Not m_ExecProcess.HasExited Then
                m_ExecProcess.Kill()
            End If
            m_ExecProcess.Dispose()
        End If
        ExecProcessAsync = True
        m_ExecProcess = New Process
        m_ExecProcess.StartInfo.FileName = sFileName
        m_ExecProcess.StartInfo.RedirectStandardInput = False
        m_ExecProcess.StartInfo.RedirectStandardOutput = False
        m_ExecProcess.StartInfo.Arguments = 1.ToString & " " & Chr(34) & sMainLuaPath & Chr(34) & " " & Chr(34) & sArguments & Chr(34)
        m_ExecProcess.StartInfo.UseShellExecute = False
        m_ExecProcess.StartInfo.CreateNoWindow = True
        Return m_ExecProcess.Start()
    End Function

    ''' <summary>
    ''' Returns False only when no asynchronous child was ever started. nExitCode is written only
    ''' when bHasExited is True, so otherwise it keeps the caller's old value.
    ''' </summary>
    Friend Function CheckExecProcessAsync(ByRef bHasExited As Boolean, ByRef nExitCode As Integer) As Boolean
        If IsNothing(m_ExecProcess) Then Return False
        bHasExited = m_ExecProcess.HasExited
        If bHasExited Then
            nExitCode = m_ExecProcess.ExitCode
        End If
        ' Each call pauses 100 ms, which throttles a caller that polls in a tight loop.
        Threading.Thread.Sleep(100)
        Return True
    End Function

End Module
