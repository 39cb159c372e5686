' Wraps one Lua script. The constructor runs the script from the main window's script directory,
' logs whether it ran, and keeps that outcome and the relative path. Scripts can later set this
' object's message text through SetMessageText, which EntStateMachineOutText calls.
Imports System.Windows.Threading
Imports Effector.Plugin.Lib

Public Class FiniteStateMachine

    Private m_bLuaExecuted As Boolean
    Private m_State As Integer
    Private m_sLuaPath As String
    Private m_sMessageText As String = ""

#Region "Public Property"
    Public ReadOnly Property bLuaExecuted As Boolean
        Get
            Return m_bLuaExecuted
        End Get
    End Property

    Friend ReadOnly Property sLuaPath As String
        Get
            Return m_sLuaPath
        End Get
    End Property


    Friend ReadOnly Property sMessageText As String
        Get
            Return m_sMessageText
        End Get
    End Property

#End Region

#Region "Method Internal"
    Friend Sub SetMessageText(sText As String)
        m_sMessageText = sText
    End Sub

#End Region


    Public Sub New(sLuaPath As String)
        m_sLuaPath = sLuaPath

        ' sLuaPath is joined to sScriptDir with a backslash, so it must be a path relative to that
        ' directory.
        m_bLuaExecuted = LuaManager.ExecFile(refMainWindowVM.MainWindowM.sScriptDir + "\" + sLuaPath)
        OblanorOutLog(m_sLuaPath + " execution " + If(m_bLuaExecuted, "ok", "failed"))
    End Sub

End Class
