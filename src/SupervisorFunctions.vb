Imports Effector.Plugin.Interface
Imports Effector.Plugin.Lib
Imports NGP_COMM_DLL.NC

''' <summary>
''' The IHost implementation given to plugins: logging, settings through IniFile, process launching,
''' and reading and writing machine variables.
''' </summary>
Public Class SupervisorFunctions
    Implements IHost

    ''' <summary>
    ''' Every member here reads Map.refMainWindowVM, so it must be set before plugins call in.
    ''' </summary>
    Public ReadOnly Property PluginTestInfo As Integer Implements IHost.PluginTestInfo
        Get
            ' Returns the m_PluginTestInfo field of the main window view model. The property is
            ' ReadOnly, so plugins can read this value through IHost but cannot set it.
            Return Map.refMainWindowVM.m_PluginTestInfo
        End Get
    End Property

    ''' <summary>
    ''' Plugin log lines go through Lua_General.OblanorOutLog, the same call this class uses for its
    ''' own machine-not-available errors. Its Boolean result is passed back unchanged.
    ''' </summary>
    Public Function PlgOutLog(sLogMsg As String) As Boolean Implements Effector.Plugin.Interface.IHost.PlgOutLog
        Return Lua_General.OblanorOutLog(sLogMsg)
    End Function

    Public Function PlgGetPrivateProfileInt(lpAppName As String, lpKeyName As String, nDefault As Integer) As Integer Implements Effector.Plugin.Interface.IHost.PlgGetPrivateProfileInt
        ' Plugin settings go through the same IniFile main calls the host uses for its own
        ' entries.
        Return IniFile.GetMainPrivateProfileInt(lpAppName, lpKeyName, nDefault)
    End Function

    ''' <summary>
    ''' Same pass-through as the integer reader. Handling of dDefault and of a missing key is left
    ''' entirely to IniFile.GetMainPrivateProfileDouble.
    ''' </summary>
    Public Function PlgGetPrivateProfileDouble(lpAppName As String, lpKeyName As String, dDefault As Double) As Double Implements Effector.Plugin.Interface.IHost.PlgGetPrivateProfileDouble
        Return IniFile.GetMainPrivateProfileDouble(lpAppName, lpKeyName, dDefault)
    End Function

    ''' <summary>
    ''' The text read comes back through the ByRef lpString, while the Integer return is whatever
    ''' GetMainPrivateProfileString returns. Callers take the setting from lpString, not from the
    ''' return value.
    ''' </summary>
    Public Function PlgGetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, ByRef lpString As String) As Integer Implements Effector.Plugin.Interface.IHost.PlgGetPrivateProfileString
        Return IniFile.GetMainPrivateProfileString(lpAppName, lpKeyName, lpDefault, lpString)
    End Function

    ''' <summary>
    ''' Declared without an access modifier, which Visual Basic treats as Public, and the Implements
    ''' clause exposes it through IHost.
    ''' </summary>
    Function PlgWritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String) As Boolean Implements Effector.Plugin.Interface.IHost.PlgWritePrivateProfileString
        Return IniFile.WriteMainPrivateProfileString(lpAppName, lpKeyName, lpString)
    End Function

    ''' <summary>
    ''' Synchronous launch that forwards the file name, sMainLuaPath and arguments unchanged and
    ''' returns the result of ExecProcessManager.ExecProcess.
    ''' </summary>
    Public Function PlgExecProcess(sFileName As String, sMainLuaPath As String, sArguments As String) As Boolean Implements Effector.Plugin.Interface.IHost.PlgExecProcess
        Return ExecProcessManager.ExecProcess(sFileName, sMainLuaPath,sArguments)
    End Function

    ''' <summary>
    ''' Pairs with PlgCheckExecProcessAsync below. Any state linking the launch to later checks
    ''' lives in ExecProcessManager, not in this class.
    ''' </summary>
    Public Function PlgExecProcessAsync(sFileName As String, sMainLuaPath As String, sArguments As String) As Boolean Implements Effector.Plugin.Interface.IHost.PlgExecProcessAsync
        Return ExecProcessManager.ExecProcessAsync(sFileName, sMainLuaPath, sArguments)
    End Function


    ''' <summary>
    ''' Takes no process argument, so plugins poll the async launch started through
    ''' ExecProcessManager.
    ''' </summary>
    Public Function PlgCheckExecProcessAsync(ByRef bHasExited As Boolean, ByRef nExitCode As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.PlgCheckExecProcessAsync
        ' Both ByRef outputs are filled by ExecProcessManager, and its Boolean return is passed
        ' through as is.
        Return ExecProcessManager.CheckExecProcessAsync(bHasExited,nExitCode)
    End Function
    Public Function ComReadShortVar(nVarAddr As Integer, ByRef nResult As Short, nMachine As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.ComReadShortVar
        ' nMachine is 1-based, so machine 1 is MachineList(0). A missing or Nothing machine gives
        ' False and a log line.
        If Map.refMainWindowVM.MachineManager.MachineList.Count >= nMachine AndAlso IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1)) = False Then
            ' On success, the machine's ReadShortVar fills nResult and supplies the return value.
            ' This method itself never assigns nResult, so on the failure branch nResult keeps
            ' whatever the caller passed in.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1).ReadShortVar(nVarAddr, nResult, 1)
        Else
            ' The message names the address and machine. For example, address 100 on machine 3
            ' logs "Error reading variable 100 on machine 3: machine not available".
            Lua_General.OblanorOutLog("Error reading variable " & nVarAddr & " on machine " & nMachine & ": machine not available")
            Return False
        End If
    End Function

    Public Function ComReadBitVar(nVarAddr As Integer, nBit As Integer, ByRef bResult As Boolean, nMachine As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.ComReadBitVar
        ' AndAlso short-circuits, so the list is indexed only after the Count check passes. With
        ' two machines, nMachine 3 stops at the Count test and goes to the log branch.
        If Map.refMainWindowVM.MachineManager.MachineList.Count >= nMachine AndAlso IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1)) = False Then
            ' nBit selects the bit within the variable at nVarAddr, and bResult is filled only by
            ' the machine's ReadBitVar call.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1).ReadBitVar(nVarAddr, nBit, bResult, 1)
        Else
            Lua_General.OblanorOutLog("Error reading variable " & nVarAddr & " on machine " & nMachine & ": machine not available")
            Return False
        End If
    End Function

    Public Function ComReadDoubleVar(nVarAddr As Integer, ByRef dResult As Double, nMachine As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.ComReadDoubleVar
        If Map.refMainWindowVM.MachineManager.MachineList.Count >= nMachine AndAlso IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1)) = False Then
            ' Same guard and pass-through as the short read, with dResult filled by ReadDoubleVar.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1).ReadDoubleVar(nVarAddr, dResult, 1)
        Else
            Lua_General.OblanorOutLog("Error reading variable " & nVarAddr & " on machine " & nMachine & ": machine not available")
            Return False
        End If
    End Function

    ''' <summary>
    ''' nValue arrives as an Integer while the machine call takes a Short, so narrowing happens in
    ''' this method. For example, 40000 throws before anything reaches the machine.
    ''' </summary>
    Public Function ComWriteShortVar(nVarAddr As Integer, nValue As Integer, nMachine As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.ComWriteShortVar
        If Map.refMainWindowVM.MachineManager.MachineList.Count >= nMachine AndAlso IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1)) = False Then
            ' CShort throws OverflowException for values outside -32768 to 32767.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1).WriteShortVar(nVarAddr, CShort(nValue), 1)
        Else
            ' Failed writes return False without logging, unlike the reads above.
            Return False
        End If
    End Function

    Public Function ComWriteBitVar(nVarAddr As Integer, nBit As Integer, bValue As Boolean, nMachine As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.ComWriteBitVar
        ' Same 1-based guard as the reads, so machine 1 maps to MachineList(0).
        If Map.refMainWindowVM.MachineManager.MachineList.Count >= nMachine AndAlso IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1)) = False Then
            ' The bit write passes bValue straight through, and the result of the machine's
            ' WriteBitVar is the return value.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1).WriteBitVar(nVarAddr, nBit, bValue, 1)
        Else
            Return False
        End If
    End Function

    Public Function ComWriteDoubleVar(nVarAddr As Integer, dValue As Double, nMachine As Integer) As Boolean Implements Effector.Plugin.Interface.IHost.ComWriteDoubleVar
        If Map.refMainWindowVM.MachineManager.MachineList.Count >= nMachine AndAlso IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1)) = False Then
            ' The Double is passed with no conversion, so unlike the short write there is no
            ' overflow path in this method.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine - 1).WriteDoubleVar(nVarAddr, dValue, 1)
        Else
            ' A write to an unavailable machine returns False and leaves no log line behind.
            Return False
        End If
    End Function

End Class
