' Exposes host functions to Lua scripts run through KeraLua: file and directory checks, INI
' access, string splitting, sleeping, process launch, Redis get, set and publish, and variable and
' file access on the machines in the main window's MachineManager, plus one shared timestamped
' log. Each Lua_ function follows one pattern. It wraps the raw state pointer, reads its arguments
' by position, clears the stack, does the work, then pushes results and returns how many it
' pushed. LuaInstallGeneral binds the module-level delegates to global Lua names and must run on a
' state before scripts call them.
Imports NGP_COMM_DLL
Imports KeraLua
Imports NGP_COMM_DLL.NC
Imports Effector.Plugin.Lib
Imports System.IO

Public Module Lua_General
    'Multithread access shared object (Multithread access to object as log callers)
    Private m_Lock_OutLog As New Object
    ''' <summary>
    ''' Must be set through SetLogPath before the first log call. File.AppendText throws on a
    ''' Nothing path, and OblanorOutLog does not catch it.
    ''' </summary>
    Private m_sLogPath As String
    Friend Sub SetLogPath(sPath As String)
        m_sLogPath = sPath
    End Sub
    ''' <summary>
    ''' Writers are serialized on m_Lock_OutLog, so lines from concurrent callers neither interleave
    ''' nor collide on the file handle. The file is opened in append mode and is flushed and closed
    ''' on every call. Lines carry only the long time of day and no date. The result is always True;
    ''' a failing write throws instead.
    ''' </summary>
    Public Function OblanorOutLog(sLogMsg As String) As Boolean
        SyncLock m_Lock_OutLog
            Using oSw As StreamWriter = File.AppendText(m_sLogPath)
                oSw.WriteLine(DateTime.Now.ToLongTimeString + " " + sLogMsg)
            End Using
        End SyncLock
        Return True
    End Function

#Region "LuaFunctionsDeclarations"
#Region "General"
    ''' <summary>
    ''' Each delegate is kept in a module field so it stays reachable for the life of the process.
    ''' Native Lua holds only a function pointer to it, which would be invalid if the delegate were
    ''' collected. A new function needs both a field here and a Register call in LuaInstallGeneral.
    ''' </summary>
    Friend func_EntIs64bit As New LuaFunction(AddressOf Lua_EntIs64bit)
    Friend func_EntOutLog As New LuaFunction(AddressOf Lua_EntOutLog)
    Friend func_EntExistsDirectory As New LuaFunction(AddressOf Lua_EntExistsDirectory)
    Friend func_EntFileExists As New LuaFunction(AddressOf Lua_EntFileExists)
    Friend func_EntCopyFile As New LuaFunction(AddressOf Lua_EntCopyFile)
    Friend func_EntGetIniFile As New LuaFunction(AddressOf Lua_EntGetIniFile)
    Friend func_EntGetDataDir As New LuaFunction(AddressOf Lua_EntGetDataDir)
    Friend func_EntGetNumberFromIni As New LuaFunction(AddressOf Lua_EntGetNumberFromIni)
    Friend func_EntGetStringFromIni As New LuaFunction(AddressOf Lua_EntGetStringFromIni)
    Friend func_EntWriteStringToIni As New LuaFunction(AddressOf Lua_EntWriteStringToIni)
    Friend func_EntGetMainNumberFromIni As New LuaFunction(AddressOf Lua_EntGetMainNumberFromIni)
    Friend func_EntGetMainStringFromIni As New LuaFunction(AddressOf Lua_EntGetMainStringFromIni)
    Friend func_EntWriteMainStringToIni As New LuaFunction(AddressOf Lua_EntWriteMainStringToIni)
    Friend func_EntSplitString As New LuaFunction(AddressOf Lua_EntSplitString)
    Friend func_EntSleep As New LuaFunction(AddressOf Lua_EntSleep)
    Friend func_EntDeleteFile As New LuaFunction(AddressOf Lua_EntDeleteFile)
    Friend func_EntFileLength As New LuaFunction(AddressOf Lua_EntFileLength)
    Friend func_EntExecProcess As New LuaFunction(AddressOf Lua_EntExecProcess)
    Friend func_EntStateMachineOutText As New LuaFunction(AddressOf Lua_EntStateMachineOutText)
#End Region

#Region "Redis"
    Friend func_RdsStringGet As New LuaFunction(AddressOf Lua_RdsStringGet)
    Friend func_RdsStringSetAsync As New LuaFunction(AddressOf Lua_RdsStringSetAsync)
    Friend func_RdsPublishAsync As New LuaFunction(AddressOf Lua_RdsPublishAsync)
#End Region

#Region "ComFunctions"
    Friend func_ComReadShortVar As New LuaFunction(AddressOf Lua_ComReadShortVar)
    Friend func_ComWriteShortVar As New LuaFunction(AddressOf Lua_ComWriteShortVar)
    Friend func_ComReadDoubleVar As New LuaFunction(AddressOf Lua_ComReadDoubleVar)
    Friend func_ComWriteDoubleVar As New LuaFunction(AddressOf Lua_ComWriteDoubleVar)
    Friend func_ComReadBitVar As New LuaFunction(AddressOf Lua_ComReadBitVar)
    Friend func_ComWriteBitVar As New LuaFunction(AddressOf Lua_ComWriteBitVar)
    Friend func_ComCopyFileToNc As New LuaFunction(AddressOf Lua_ComCopyFileToNc)
#End Region
#End Region


#Region " General "
    ''' <summary>
    ''' Reports the bitness of the running process, not of the OS: IntPtr.Size is 4 in a 32-bit
    ''' process, so the script gets false there and true with 8-byte pointers. The return value is
    ''' the number of results left on the Lua stack.
    ''' </summary>
    Private Function Lua_EntIs64bit(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        state.PushBoolean(Not (IntPtr.Size = 4))
        Return 1
    End Function

    ''' <summary>
    ''' Passes the first argument to OblanorOutLog and returns 0, so the call yields nothing in Lua.
    ''' </summary>
    Private Function Lua_EntOutLog(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sLogMsg As String = ""
        Dim nMode = 0

        Call LuaCheckParam(state, 1, sLogMsg)
        Call LuaGetParam(state, 2, nMode)
        ' Clearing the arguments first leaves anything pushed afterwards as the only results Lua
        ' sees.
        Call LuaClearStack(state)

        Call OblanorOutLog(sLogMsg)
        Return 0
    End Function

    Private Function Lua_EntExistsDirectory(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim strDirectory As String = ""

        Call LuaCheckParam(state, 1, strDirectory)
        Call LuaClearStack(state)

        Dim bExists As Boolean
        ' Any exception is logged and reported as false, so the script always gets a Boolean.
        Try
            bExists = IO.Directory.Exists(strDirectory)
        Catch ex As Exception
            bExists = False
            Call OblanorOutLog("Lua_EntExistsDirectory on " & strDirectory & " failed! " & ex.Message)
        End Try
        Call LuaSetParam(state, bExists)
        Return 1
    End Function

    ''' <summary>
    ''' Same contract as Lua_EntExistsDirectory, applied to files.
    ''' </summary>
    Private Function Lua_EntFileExists(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sPath As String = ""

        Call LuaCheckParam(state, 1, sPath)
        Call LuaClearStack(state)

        Dim bExists As Boolean
        Try
            bExists = IO.File.Exists(sPath)
        Catch ex As Exception
            bExists = False
            Call OblanorOutLog("Lua_EntExistsDirectory on " & sPath & " failed! " & ex.Message)
        End Try
        Call LuaSetParam(state, bExists)
        Return 1
    End Function

    Private Function Lua_EntCopyFile(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSrcPath As String = ""
        Dim sDstPath As String = ""

        Call LuaCheckParam(state, 1, sSrcPath)
        Call LuaCheckParam(state, 2, sDstPath)
        Call LuaClearStack(state)

        Dim bResult As Boolean = False
        Try
            ' The True argument overwrites an existing destination instead of failing. The pushed
            ' Boolean is true only when Copy returned without an exception.
            System.IO.File.Copy(sSrcPath, sDstPath, True)
            bResult = True
        Catch ex As Exception
            bResult = False
            Call OblanorOutLog("Lua_EntCopyFile from " & sSrcPath & " to " & sDstPath & " failed! " & ex.Message)
        End Try
        Call LuaSetParam(state, bResult)
        Return 1
    End Function

    Private Function Lua_EntDeleteFile(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim strFilePath As String = ""
        Call LuaCheckParam(state, 1, strFilePath)
        LuaClearStack(state)

        Dim bSuccess As Boolean
        Try
            ' File.Delete does not throw for a file that is already absent, so a missing file
            ' still reports true. A missing directory or a locked file is logged and reports
            ' false.
            System.IO.File.Delete(strFilePath)
            bSuccess = True
        Catch ex As Exception
            bSuccess = False
            Call OblanorOutLog("Lua_EntDeleteFile" & strFilePath & " failed! " & ex.Message)
        End Try

        Call LuaSetParam(state, bSuccess)
        Return 1
    End Function

    ''' <summary>
    ''' Pushes the path of the main INI file used by the Main functions, so a script can also pass
    ''' it to the path-taking INI functions.
    ''' </summary>
    Private Function Lua_EntGetIniFile(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)

        Call LuaSetParam(state, IniFile.sPath)
        Return 1
    End Function

    ''' <summary>
    ''' Pushes the data root held by the main window model, so Map.refMainWindowVM must be set
    ''' before a script calls this.
    ''' </summary>
    Private Function Lua_EntGetDataDir(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)

        Call LuaSetParam(state, refMainWindowVM.MainWindowM.sDataRoot)
        Return 1
    End Function

    ''' <summary>
    ''' Arguments are section, key, default and ini file path. The default and the value pushed back
    ''' are Doubles.
    ''' </summary>
    Private Function Lua_EntGetNumberFromIni(ByVal p As IntPtr) As Integer
        ' The lookup and any defaulting happen in GenInterface.GetPrivateProfileDouble, and its
        ' result is pushed as a Lua number.
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim ndDefaultValue As Double = 0
        Dim sIniFile As String = ""

        Call LuaCheckParam(state, 1, sSection)
        Call LuaCheckParam(state, 2, sKey)
        Call LuaCheckParam(state, 3, ndDefaultValue)
        Call LuaCheckParam(state, 4, sIniFile)
        Call LuaClearStack(state)

        Dim dValue As Double = GenInterface.GetPrivateProfileDouble(sSection, sKey, ndDefaultValue, sIniFile)
        Call LuaSetParam(state, dValue)

        Return 1
    End Function

    ''' <summary>
    ''' String counterpart of Lua_EntGetNumberFromIni. sValue is handed to
    ''' GenInterface.GetPrivateProfileString to be filled, and whatever it holds afterwards is
    ''' pushed.
    ''' </summary>
    Private Function Lua_EntGetStringFromIni(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim sDefaultValue As String = 0
        Dim sIniFile As String = ""

        Call LuaCheckParam(state, 1, sSection)
        Call LuaCheckParam(state, 2, sKey)
        Call LuaCheckParam(state, 3, sDefaultValue)
        Call LuaCheckParam(state, 4, sIniFile)
        Call LuaClearStack(state)

        Dim sValue As String = ""
        GenInterface.GetPrivateProfileString(sSection, sKey, sDefaultValue, sValue, sIniFile)
        Call LuaSetParam(state, sValue)

        Return 1
    End Function

    ''' <summary>
    ''' Arguments are section, key, value and ini file path; pushes the Boolean from
    ''' WritePrivateProfileString.
    ''' </summary>
    Private Function Lua_EntWriteStringToIni(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim sValue As String = ""
        Dim sIniFile As String = ""

        Call LuaCheckParam(state, 1, sSection)
        Call LuaCheckParam(state, 2, sKey)
        Call LuaCheckParam(state, 3, sValue)
        Call LuaCheckParam(state, 4, sIniFile)
        Call LuaClearStack(state)

        Dim bSucess As Boolean = GenInterface.WritePrivateProfileString(sSection, sKey, sValue, sIniFile)
        Call LuaSetParam(state, bSucess)

        Return 1
    End Function

    ''' <summary>
    ''' Reads a number from the main INI file through IniFile. It takes only section, key and
    ''' default, because the file is fixed.
    ''' </summary>
    Private Function Lua_EntGetMainNumberFromIni(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim ndDefaultValue As Double = 0

        Call LuaCheckParam(state, 1, sSection)
        Call LuaCheckParam(state, 2, sKey)
        Call LuaCheckParam(state, 3, ndDefaultValue)
        Call LuaClearStack(state)

        Dim dValue As Double = IniFile.GetMainPrivateProfileDouble(sSection, sKey, ndDefaultValue)
        Call LuaSetParam(state, dValue)

        Return 1
    End Function

    ''' <summary>
    ''' String counterpart of Lua_EntGetMainNumberFromIni. sValue is filled by
    ''' IniFile.GetMainPrivateProfileString and then pushed.
    ''' </summary>
    Private Function Lua_EntGetMainStringFromIni(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim sDefaultValue As String = 0

        Call LuaCheckParam(state, 1, sSection)
        Call LuaCheckParam(state, 2, sKey)
        Call LuaCheckParam(state, 3, sDefaultValue)
        Call LuaClearStack(state)

        Dim sValue As String = ""
        IniFile.GetMainPrivateProfileString(sSection, sKey, sDefaultValue, sValue)
        Call LuaSetParam(state, sValue)

        Return 1
    End Function

    ''' <summary>
    ''' Same as Lua_EntWriteStringToIni but on the main settings file, so no path argument is taken.
    ''' </summary>
    Private Function Lua_EntWriteMainStringToIni(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim sValue As String = ""

        Call LuaCheckParam(state, 1, sSection)
        Call LuaCheckParam(state, 2, sKey)
        Call LuaCheckParam(state, 3, sValue)
        Call LuaClearStack(state)

        Dim bSucess As Boolean = IniFile.WriteMainPrivateProfileString(sSection, sKey, sValue)
        Call LuaSetParam(state, bSucess)

        Return 1
    End Function

    ''' <summary>
    ''' Splits the first argument on one character and hands the whole array to LuaSetParam as a
    ''' single result. sDivider starts as a comma, so a comma is used unless LuaGetParam overwrites
    ''' it. Example: "a,b,,c" gives the four strings "a", "b", "" and "c". Adjacent dividers yield
    ''' empty entries, and text without the divider gives a one-element array.
    ''' </summary>
    Private Function Lua_EntSplitString(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sString As String = ""
        Dim sDivider As Char = ","

        Call LuaCheckParam(state, 1, sString)
        Call LuaGetParam(state, 2, sDivider)
        Call LuaClearStack(state)

        Dim ArrString As String() = sString.Split(sDivider)
        Call LuaSetParam(state, ArrString)

        Return 1
    End Function

    ''' <summary>
    ''' Blocks the thread running the script for the given milliseconds. A value of 0 gives up only
    ''' the rest of the time slice, -1 blocks indefinitely, and any other negative value throws.
    ''' </summary>
    Private Function Lua_EntSleep(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndMillisecondi As Integer = 0

        Call LuaCheckParam(state, 1, ndMillisecondi)
        Call LuaClearStack(state)
        System.Threading.Thread.Sleep(ndMillisecondi)

        Return 0
    End Function

    ''' <summary>
    ''' Pushes the file size in bytes as a Long. A blank path or a missing file returns 0 results,
    ''' so the script gets nil rather than 0 and can tell a missing file from an empty one.
    ''' </summary>
    Private Function Lua_EntFileLength(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sPath As String = 0

        LuaCheckParam(state, 1, sPath)
        Call LuaClearStack(state)

        If String.IsNullOrWhiteSpace(sPath) Then
            Return 0
        End If

        Dim oFileInfo = New IO.FileInfo(sPath)

        If IsNothing(oFileInfo) OrElse Not oFileInfo.Exists Then
            Return 0
        End If

        LuaSetParam(state, oFileInfo.Length)
        Return 1
    End Function

#End Region

#Region "Redis Part"
    ''' <summary>
    ''' Redis is touched only when RedisManager and its Subscriber both exist. Otherwise the call is
    ''' logged and returns the single value pushed by the argument-less LuaSetParam.
    ''' </summary>
    Private Function Lua_RdsStringGet(p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sKey As String = ""
        Dim sValue As String

        If IsNothing(refMainWindowVM.RedisManager) OrElse IsNothing(refMainWindowVM.RedisManager.Subscriber) Then
            Call OblanorOutLog("Error! Trying to get string from a non existent redis!")
            Call LuaSetParam(state)
            Return 1
        End If
        Call LuaCheckParam(state, 1, sKey)
        Call LuaClearStack(state)

        ' StringGet waits for the server's reply, and the value is converted to String when
        ' assigned.
        sValue = refMainWindowVM.RedisManager.RedisDb.StringGet(sKey)
        Call LuaSetParam(state, sValue)

        Return 1
    End Function

    ''' <summary>
    ''' Uses the same guard as Lua_RdsStringGet, but returns no result when the guard fails. The
    ''' task from StringSetAsync is not awaited, so the script resumes before the server has the
    ''' value, and Lua gets no result either way.
    ''' </summary>
    Private Function Lua_RdsStringSetAsync(p As IntPtr) As Integer
        If IsNothing(refMainWindowVM.RedisManager) OrElse IsNothing(refMainWindowVM.RedisManager.Subscriber) Then
            Call OblanorOutLog("Error! Trying to set string on a non existent redis!")
            Return 0
        End If

        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sKey As String = ""
        Dim sValue As String = 0
        Call LuaCheckParam(state, 1, sKey)
        Call LuaCheckParam(state, 2, sValue)
        Call LuaClearStack(state)

        refMainWindowVM.RedisManager.RedisDb.StringSetAsync(sKey, sValue)

        Return 0
    End Function

    ''' <summary>
    ''' Publishes the second argument on the channel named by the first, through the Subscriber. As
    ''' with the set, the task is not awaited and Lua gets no result.
    ''' </summary>
    Private Function Lua_RdsPublishAsync(p As IntPtr) As Integer
        If IsNothing(refMainWindowVM.RedisManager) OrElse IsNothing(refMainWindowVM.RedisManager.Subscriber) Then
            Call OblanorOutLog("Error! Trying to publish on a non existent redis!")
            Return 0
        End If

        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sMessage As String = ""
        Dim sPayload As String = 0

        Call LuaCheckParam(state, 1, sMessage)
        Call LuaCheckParam(state, 2, sPayload)
        Call LuaClearStack(state)

        refMainWindowVM.RedisManager.Subscriber.PublishAsync(sMessage, sPayload)

        Return 0
    End Function
#End Region

#Region "ComFunctions"
    ''' <summary>
    ''' Machine numbers from Lua count from 1, so machine 1 is MachineList index 0. On success the
    ''' short value is pushed as a Lua integer. On failure the NC error is logged and nothing is
    ''' returned, so the script sees nil.
    ''' </summary>
    Private Function Lua_ComReadShortVar(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndVarNum As Integer = 0
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, ndVarNum)
        Call LuaCheckParam(state, 2, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        Dim nValue As Short = 0
        If oNc.ReadShortVar(ndVarNum, nValue, 1) Then
            state.PushInteger(nValue)
            Return 1
        Else
            Call OblanorOutLog("Error reading variable " & ndVarNum & " on machine " & ndMachineNum & ": " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Arguments are variable, bit and machine number. The result contract matches
    ''' Lua_ComReadShortVar, with the bit pushed as a Boolean, so a failed read gives nil, not
    ''' false.
    ''' </summary>
    Private Function Lua_ComReadBitVar(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndVarNum As Integer = 0
        Dim ndBitNum As Integer = 0
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, ndVarNum)
        Call LuaCheckParam(state, 2, ndBitNum)
        Call LuaCheckParam(state, 3, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        Dim bValue As Boolean = False
        If oNc.ReadBitVar(ndVarNum, ndBitNum, bValue, 1) Then
            state.PushBoolean(bValue)
            Return 1
        Else
            Call OblanorOutLog("Error reading variable " & ndVarNum & " on machine " & ndMachineNum & ": " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Double counterpart of Lua_ComReadShortVar; the value is pushed as a Lua number.
    ''' </summary>
    Private Function Lua_ComReadDoubleVar(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndVarNum As Integer = 0
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, ndVarNum)
        Call LuaCheckParam(state, 2, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        Dim dValue As Double = 0
        If oNc.ReadDoubleVar(ndVarNum, dValue, 1) Then
            state.PushNumber(dValue)
            Return 1
        Else
            Call OblanorOutLog("Error reading variable " & ndVarNum & " on machine " & ndMachineNum & ": " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' The write functions share one contract: true is pushed on success and nothing on failure. A
    ''' script therefore sees true or nil, never false, and must test for nil. Arguments are
    ''' variable, value and the 1-based machine number.
    ''' </summary>
    Private Function Lua_ComWriteShortVar(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndVarNum As Integer = 0
        Dim ndVarValue As Integer = 0
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, ndVarNum)
        Call LuaCheckParam(state, 2, ndVarValue)
        Call LuaCheckParam(state, 3, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        If oNc.WriteShortVar(ndVarNum, ndVarValue, 1) Then
            state.PushBoolean(True)
            Return 1
        Else
            Call OblanorOutLog("Error writing " & ndVarValue & " on variable " & ndVarNum & " on machine " & ndMachineNum & ": " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Arguments are variable, bit, Boolean value and machine number; the result works as in
    ''' Lua_ComWriteShortVar.
    ''' </summary>
    Private Function Lua_ComWriteBitVar(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndVarNum As Integer = 0
        Dim ndBitNum As Integer = 0
        Dim bVarValue As Boolean = False
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, ndVarNum)
        Call LuaCheckParam(state, 2, ndBitNum)
        Call LuaCheckParam(state, 3, bVarValue)
        Call LuaCheckParam(state, 4, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        If oNc.WriteBitVar(ndVarNum, ndBitNum, bVarValue, 1) Then
            state.PushBoolean(True)
            Return 1
        Else
            Call OblanorOutLog("Error writing " & bVarValue & " on variable " & ndVarNum & " on machine " & ndMachineNum & ": " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Double counterpart of Lua_ComWriteShortVar, with the same true-or-nil result.
    ''' </summary>
    Private Function Lua_ComWriteDoubleVar(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim ndVarNum As Integer = 0
        Dim dbVarValue As Double = 0
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, ndVarNum)
        Call LuaCheckParam(state, 2, dbVarValue)
        Call LuaCheckParam(state, 3, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        If oNc.WriteDoubleVar(ndVarNum, dbVarValue, 1) Then
            state.PushBoolean(True)
            Return 1
        Else
            Call OblanorOutLog("Error writing " & dbVarValue & " on variable " & ndVarNum & " on machine " & ndMachineNum & ": " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Copies a local file to the given path on the machine through its NC object. The result is
    ''' true or nil, as with the writes, and the NC error is logged on failure.
    ''' </summary>
    Private Function Lua_ComCopyFileToNc(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sPathLocal As String = ""
        Dim sPathNc As String = ""
        Dim ndMachineNum As Integer = 0

        Call LuaCheckParam(state, 1, sPathLocal)
        Call LuaCheckParam(state, 2, sPathNc)
        Call LuaCheckParam(state, 3, ndMachineNum)
        Call LuaClearStack(state)

        'Ottengo Classe
        Dim oNc As NC_generic = refMainWindowVM.MachineManager.MachineList(ndMachineNum - 1)
        'Operazioni
        If oNc.CopyFileToNc(sPathLocal, sPathNc) Then
            state.PushBoolean(True)
            Return 1
        Else
            Call OblanorOutLog("Copy file " & sPathLocal & " to " & sPathNc & " failed! Error: " & oNc.ErrMsg)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Passes path, arguments and working directory to ExecProcessManager.ExecProcess. It pushes
    ''' true on success, returns no result otherwise, and logs nothing here on failure.
    ''' </summary>
    Private Function Lua_EntExecProcess(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sPath As String = ""
        Dim sArguments As String = ""
        Dim sWorkDir As String = ""

        Call LuaCheckParam(state, 1, sPath)
        Call LuaCheckParam(state, 2, sArguments)
        Call LuaCheckParam(state, 3, sWorkDir)
        Call LuaClearStack(state)

        If ExecProcessManager.ExecProcess(sPath, sArguments, sWorkDir) Then
            state.PushBoolean(True)
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Sets the message text of a state machine. The text comes first and the id second. The id
    ''' counts from 1 into FiniteStateMachineList, so id 1 is index 0. The call returns no result.
    ''' </summary>
    Private Function Lua_EntStateMachineOutText(ByVal p As IntPtr) As Integer
        Dim state As KeraLua.Lua = KeraLua.Lua.FromIntPtr(p)
        Dim sString As String = ""
        Dim nFsmId As Integer = 0

        Call LuaCheckParam(state, 1, sString)
        Call LuaCheckParam(state, 2, nFsmId)
        Call LuaClearStack(state)

        Dim oFsm As FiniteStateMachine = refMainWindowVM.FiniteStateMachineManager.FiniteStateMachineList(nFsmId - 1)
        oFsm.SetMessageText(sString)
        Return 0
    End Function
#End Region


    ''' <summary>
    ''' Binds every delegate to a Lua global named like its function without the Lua_ prefix. A
    ''' Nothing state returns False before anything is registered. Registering again on the same
    ''' state replaces the globals.
    ''' </summary>
    Friend Function LuaInstallGeneral(state As KeraLua.Lua) As Boolean
        If IsNothing(state) Then
            Return False
        End If

        state.Register("EntIs64bit", func_EntIs64bit)
        state.Register("EntOutLog", func_EntOutLog)
        state.Register("EntExistsDirectory", func_EntExistsDirectory)
        state.Register("EntFileExists", func_EntFileExists)
        state.Register("EntCopyFile", func_EntCopyFile)
        state.Register("EntGetIniFile", func_EntGetIniFile)
        state.Register("EntGetDataDir", func_EntGetDataDir)
        state.Register("EntGetNumberFromIni", func_EntGetNumberFromIni)
        state.Register("EntGetStringFromIni", func_EntGetStringFromIni)
        state.Register("EntWriteStringToIni", func_EntWriteStringToIni)
        state.Register("EntGetMainNumberFromIni", func_EntGetMainNumberFromIni)
        state.Register("EntGetMainStringFromIni", func_EntGetMainStringFromIni)
        state.Register("EntWriteMainStringToIni", func_EntWriteMainStringToIni)
        state.Register("EntSplitString", func_EntSplitString)
        state.Register("EntSleep", func_EntSleep)
        state.Register("EntFileLength", func_EntFileLength)
        state.Register("EntDeleteFile", func_EntDeleteFile)
        state.Register("EntExecProcess", func_EntExecProcess)
        state.Register("EntStateMachineOutText", func_EntStateMachineOutText)

        state.Register("RdsStringGet", func_RdsStringGet)
        state.Register("RdsStringSetAsync", func_RdsStringSetAsync)
        state.Register("RdsPublishAsync", func_RdsPublishAsync)

        state.Register("ComReadShortVar", func_ComReadShortVar)
        state.Register("ComWriteShortVar", func_ComWriteShortVar)
        state.Register("ComReadDoubleVar", func_ComReadDoubleVar)
        state.Register("ComWriteDoubleVar", func_ComWriteDoubleVar)
        state.Register("ComReadBitVar", func_ComReadBitVar)
        state.Register("ComWriteBitVar", func_ComWriteBitVar)
        state.Register("ComCopyFileToNc", func_ComCopyFileToNc)

        Return True
    End Function

End Module
