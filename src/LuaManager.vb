' Holds one KeraLua interpreter for the whole program and wraps it with helpers to set and read
' globals, create global tables, run a script file and call a global or table-qualified function.
' Init must run first: it creates the state, opens the standard libraries and installs the general
' functions. Every other member then works on that same state until Close disposes it. Lua errors
' are written to the log and reported as False.
Imports KeraLua
Imports Effector.Plugin.Lib

Public Module LuaManager

    ''' <summary>
    ''' Shared by every member; it is Nothing before Init and after Close.
    ''' </summary>
    Private m_state As Lua

    Friend ReadOnly Property state() As KeraLua.Lua
        Get
            Return m_state
        End Get
    End Property

    ''' <summary>
    ''' Each SetGlobVar and GetGlobVar overload passes the module's state to the matching Lua_Aux
    ''' helper and returns that helper's result, so Init must have run.
    ''' </summary>
    Friend Function SetGlobVar(ByVal sName As String, ByVal bValue As Boolean) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, bValue)
    End Function

    Friend Function SetGlobVar(ByVal sName As String, ByVal nValue As Integer) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, nValue)
    End Function

    Friend Function SetGlobVar(ByVal sName As String, ByVal dValue As Double) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, dValue)
    End Function

    Friend Function SetGlobVar(ByVal sName As String, ByVal sValue As String) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, sValue)
    End Function

    Friend Function GetGlobVar(ByVal sName As String, ByRef bValue As Boolean) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, bValue)
    End Function

    Friend Function GetGlobVar(ByVal sName As String, ByRef nValue As Integer) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, nValue)
    End Function

    Friend Function GetGlobVar(ByVal sName As String, ByRef dValue As Double) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, dValue)
    End Function

    Friend Function GetGlobVar(ByVal sName As String, ByRef sValue As String) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, sValue)
    End Function

    Friend Function CreateGlobTable(ByVal sName As String) As Boolean
        Return Lua_Aux.LuaCreateGlobTable(m_state, sName)
    End Function

    Public Function ExecFile(ByVal sPath As String) As Boolean
        If IsNothing(m_state) Then Return False
        ' LoadFile compiles the chunk without running it; on failure the error message is left on
        ' top of the stack, so it is read and then popped to keep the stack balanced.
        Dim Status As LuaStatus = m_state.LoadFile(sPath)
        Dim sErr As String = String.Empty
        If Status <> LuaStatus.OK Then
            sErr = m_state.ToString(-1)
            m_state.Pop(1)
            Lua_General.OblanorOutLog("Fail loading file: " & sPath & "ERROR:" & sErr)
            Return False
        End If
        ' Runs the loaded chunk with no arguments; -1 keeps all of its results, and no message
        ' handler is used.
        Status = m_state.PCall(0, -1, 0)
        If Status <> LuaStatus.OK Then
            sErr = m_state.ToString(-1)
            m_state.Pop(1)
            Lua_General.OblanorOutLog("Fail calling file: " & sPath & " ERROR: " & If(String.IsNullOrWhiteSpace(sErr), "Unknown", sErr))
        End If
        Return Status = LuaStatus.OK
    End Function
    Public Function ExecLuaFunction(sName As String, nReturns As Integer, Params() As Object) As Boolean
        ' A dotted name such as "ui.show" is looked up as field show of global table ui; only the
        ' first two parts of the split are used.
        If sName.Contains(".") Then
            Dim sTable As String = ""
            Dim sFunc As String = ""
            Dim Ele As String() = sName.Split("."c)
            sTable = Ele(0)
            sFunc = Ele(1)
            m_state.GetGlobal(sTable)
            If Not m_state.IsTable(-1) Then
                m_state.Pop(1)
                Return False
            End If
            m_state.GetField(-1, sFunc)
            ' The stack is [table, function] here; copying the function over the table slot and
            ' popping once leaves only the function, as if it had been a plain global.
            m_state.Copy(-1, -2)
            m_state.Pop(1)
        Else
            m_state.GetGlobal(sName)
        End If

        Dim Args As Integer = 0
        If Not IsNothing(Params) Then
            Args = Params.Count
            ' Arguments are pushed left to right after the function, so Params {True, 3} pushes
            ' true and then integer 3 and calls with two arguments.
            For Each item As Object In Params
                Select Case item.GetType
                    Case GetType(Boolean)
                        m_state.PushBoolean(CBool(item))
                    Case GetType(Integer)
                        m_state.PushInteger(CInt(item))
                    Case GetType(Double)
                        m_state.PushNumber(CDbl(item))
                    Case GetType(String)
                        m_state.PushString(CStr(item))
                End Select
            Next
        End If

        Dim status As LuaStatus = m_state.PCall(Args, -1, 0)
        If status <> LuaStatus.OK Then
            Dim sErr As String = m_state.ToString(-1)
            m_state.Pop(1)
            Lua_General.OblanorOutLog("Fail calling function: " & sName & " ERROR: " & sErr)
            Return False
        End If

        Return True
    End Function

    Public Function Init() As Boolean
        ' Closing any previous state first lets Init be called again to get a fresh interpreter
        ' with no leftover globals.
        If Not IsNothing(m_state) Then
            m_state.Close()
            m_state = Nothing
        End If
        m_state = New Lua(True)
        If IsNothing(m_state) Then
            Lua_General.OblanorOutLog("Error in Lua interpreter starting (LuaManager.Init)")
            Return False
        End If
        m_state.OpenLibs()

        If Not Lua_General.LuaInstallGeneral(m_state) Then
            Return False
        End If

        Return True
    End Function

    Public Function Close() As Boolean
        If IsNothing(m_state) Then Return False
        m_state.Close()
        m_state = Nothing
        Return True
    End Function

End Module
