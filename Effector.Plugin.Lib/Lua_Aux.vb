Imports KeraLua

Namespace Global.Effector.Plugin.Lib

    ''' <summary>
    ''' Moves values between .NET and a Lua state. A name "A.B" is field B of the global table A. No
    ''' helper raises a Lua error: an argument that is missing or does not convert as Lua converts
    ''' it leaves the variable as it was, and the result is False.
    ''' </summary>
    Public Module Lua_Aux

        ''' <summary>
        ''' Pushes the global, or the field of a global table; pushes nothing and returns False when
        ''' the table is missing.
        ''' </summary>
        Private Function PushGlobVar(state As Lua, sName As String) As Boolean
            Dim nDot As Integer = sName.IndexOf("."c)
            If nDot < 0 Then
                state.GetGlobal(sName)
                Return True
            End If
            state.GetGlobal(sName.Substring(0, nDot))
            If Not state.IsTable(-1) Then
                state.Pop(1)
                Return False
            End If
            state.GetField(-1, sName.Substring(nDot + 1))
            state.Remove(-2)
            Return True
        End Function

        ''' <summary>
        ''' Pops the value on top of the stack into the global, or into the field of a global table.
        ''' </summary>
        Private Function PopGlobVar(state As Lua, sName As String) As Boolean
            Dim nDot As Integer = sName.IndexOf("."c)
            If nDot < 0 Then
                state.SetGlobal(sName)
                Return True
            End If
            state.GetGlobal(sName.Substring(0, nDot))
            If Not state.IsTable(-1) Then
                state.Pop(2)
                Return False
            End If
            state.Insert(-2)
            state.SetField(-2, sName.Substring(nDot + 1))
            state.Pop(1)
            Return True
        End Function

        Public Function LuaSetGlobVar(state As Lua, sName As String, bValue As Boolean) As Boolean
            state.PushBoolean(bValue)
            Return PopGlobVar(state, sName)
        End Function

        Public Function LuaSetGlobVar(state As Lua, sName As String, nValue As Integer) As Boolean
            state.PushInteger(nValue)
            Return PopGlobVar(state, sName)
        End Function

        Public Function LuaSetGlobVar(state As Lua, sName As String, dValue As Double) As Boolean
            state.PushNumber(dValue)
            Return PopGlobVar(state, sName)
        End Function

        Public Function LuaSetGlobVar(state As Lua, sName As String, sValue As String) As Boolean
            state.PushString(sValue)
            Return PopGlobVar(state, sName)
        End Function

        Public Function LuaGetGlobVar(state As Lua, sName As String, ByRef bValue As Boolean) As Boolean
            If Not PushGlobVar(state, sName) Then Return False
            LuaGetGlobVar = LuaCheckParam(state, -1, bValue)
            state.Pop(1)
        End Function

        Public Function LuaGetGlobVar(state As Lua, sName As String, ByRef nValue As Integer) As Boolean
            If Not PushGlobVar(state, sName) Then Return False
            LuaGetGlobVar = LuaCheckParam(state, -1, nValue)
            state.Pop(1)
        End Function

        Public Function LuaGetGlobVar(state As Lua, sName As String, ByRef dValue As Double) As Boolean
            If Not PushGlobVar(state, sName) Then Return False
            LuaGetGlobVar = LuaCheckParam(state, -1, dValue)
            state.Pop(1)
        End Function

        Public Function LuaGetGlobVar(state As Lua, sName As String, ByRef sValue As String) As Boolean
            If Not PushGlobVar(state, sName) Then Return False
            LuaGetGlobVar = LuaCheckParam(state, -1, sValue)
            state.Pop(1)
        End Function

        Public Function LuaCreateGlobTable(state As Lua, sName As String) As Boolean
            state.NewTable()
            state.SetGlobal(sName)
            Return True
        End Function

        Public Function LuaCheckParam(state As Lua, nIndex As Integer, ByRef sValue As String) As Boolean
            If Not state.IsStringOrNumber(nIndex) Then Return False
            sValue = state.ToString(nIndex, False)
            Return True
        End Function

        Public Function LuaCheckParam(state As Lua, nIndex As Integer, ByRef nValue As Integer) As Boolean
            Dim nLuaValue As Long? = state.ToIntegerX(nIndex)
            If Not nLuaValue.HasValue OrElse nLuaValue.Value < Integer.MinValue OrElse nLuaValue.Value > Integer.MaxValue Then Return False
            nValue = CInt(nLuaValue.Value)
            Return True
        End Function

        Public Function LuaCheckParam(state As Lua, nIndex As Integer, ByRef dValue As Double) As Boolean
            Dim dLuaValue As Double? = state.ToNumberX(nIndex)
            If Not dLuaValue.HasValue Then Return False
            dValue = dLuaValue.Value
            Return True
        End Function

        Public Function LuaCheckParam(state As Lua, nIndex As Integer, ByRef bValue As Boolean) As Boolean
            If state.IsNone(nIndex) Then Return False
            bValue = state.ToBoolean(nIndex)
            Return True
        End Function

        Public Function LuaGetParam(state As Lua, nIndex As Integer, ByRef nValue As Integer) As Boolean
            Return LuaCheckParam(state, nIndex, nValue)
        End Function

        ''' <summary>
        ''' Takes the first character of a string argument.
        ''' </summary>
        Public Function LuaGetParam(state As Lua, nIndex As Integer, ByRef cValue As Char) As Boolean
            Dim sValue As String = ""
            If Not LuaCheckParam(state, nIndex, sValue) OrElse sValue.Length = 0 Then Return False
            cValue = sValue(0)
            Return True
        End Function

        Public Sub LuaClearStack(state As Lua)
            state.SetTop(0)
        End Sub

        Public Sub LuaSetParam(state As Lua)
            state.PushNil()
        End Sub

        Public Sub LuaSetParam(state As Lua, bValue As Boolean)
            state.PushBoolean(bValue)
        End Sub

        Public Sub LuaSetParam(state As Lua, sValue As String)
            state.PushString(sValue)
        End Sub

        Public Sub LuaSetParam(state As Lua, dValue As Double)
            state.PushNumber(dValue)
        End Sub

        Public Sub LuaSetParam(state As Lua, nValue As Long)
            state.PushInteger(nValue)
        End Sub

        ''' <summary>
        ''' Pushes the strings as a Lua sequence, indexed from 1.
        ''' </summary>
        Public Sub LuaSetParam(state As Lua, saValue As String())
            state.NewTable()
            For i As Integer = 0 To saValue.Length - 1
                state.PushString(saValue(i))
                state.RawSetInteger(-2, i + 1)
            Next
        End Sub

    End Module

End Namespace
