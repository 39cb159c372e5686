' Stand-in for a plugin (see README): the parts the program loads from the file named by
' [General] PluginName under Plugin\. MainMenu and Project fill the window; LuaManager registers
' PlgOutLog, a Lua function that writes to the program's log through the IHost MEF hands in.
Imports System.ComponentModel.Composition
Imports System.Windows.Controls
Imports Effector.Plugin.Interface
Imports Effector.Plugin.Lib
Imports KeraLua

<Export(GetType(IPluginControl))>
<ExportMetadata("Name", "MainMenu")>
Public Class MainMenu
    Inherits Grid
    Implements IPluginControl

    Public Sub New()
        Children.Add(New TextBlock With {.Text = "Sample plugin"})
    End Sub
End Class

<Export(GetType(IPluginControl))>
<ExportMetadata("Name", "Project")>
Public Class Project
    Inherits Grid
    Implements IPluginControl
End Class

<Export(GetType(IPluginLuaManager))>
<ExportMetadata("Name", "LuaManager")>
Public Class LuaManager
    Implements IPluginLuaManager

    ' Lua keeps only a pointer to the delegate, so it lives in a field; the host it calls too.
    Private Shared ReadOnly func_PlgOutLog As New LuaFunction(AddressOf Lua_PlgOutLog)
    Private Shared m_Host As IHost

    <Import()>
    Public Property Host As IHost

    Public Sub PlgInit(state As Lua) Implements IPluginLuaManager.PlgInit
        m_Host = Host
        state.Register("PlgOutLog", func_PlgOutLog)
    End Sub

    Private Shared Function Lua_PlgOutLog(p As IntPtr) As Integer
        Dim state As Lua = Lua.FromIntPtr(p)
        Dim sLogMsg As String = ""
        Call LuaCheckParam(state, 1, sLogMsg)
        Call LuaClearStack(state)
        Call LuaSetParam(state, m_Host.PlgOutLog(sLogMsg))
        Return 1
    End Function
End Class
