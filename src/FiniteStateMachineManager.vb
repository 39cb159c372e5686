Imports System.Windows.Threading

''' <summary>
''' One FiniteStateMachine for each script in [General] MachineState, a comma-separated list of
''' files under Script\. Every 500 ms each machine whose script ran is stepped: the global function
''' named after its script file (Fsm1.lua defines Fsm1) is called with the machine's 1-based id.
''' </summary>
Public Class FiniteStateMachineManager

    Private m_FiniteStateMachineList As New List(Of FiniteStateMachine)
    Private m_FiniteStateMachineTimer As New DispatcherTimer

    Friend ReadOnly Property FiniteStateMachineList As List(Of FiniteStateMachine)
        Get
            Return m_FiniteStateMachineList
        End Get
    End Property

    Public Sub New()
        Dim sMachineState As String = ""
        IniFile.GetMainPrivateProfileString(ConstIni.S_GENERAL, ConstIni.K_MACHINESTATE, "", sMachineState)
        For Each sScript As String In sMachineState.Split(","c)
            If Not String.IsNullOrWhiteSpace(sScript) Then m_FiniteStateMachineList.Add(New FiniteStateMachine(sScript.Trim()))
        Next

        m_FiniteStateMachineTimer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler m_FiniteStateMachineTimer.Tick, AddressOf FiniteStateMachineTimer_Tick
        m_FiniteStateMachineTimer.Start()
    End Sub

    Private Sub FiniteStateMachineTimer_Tick()
        For i As Integer = 0 To m_FiniteStateMachineList.Count - 1
            If m_FiniteStateMachineList(i).bLuaExecuted Then
                LuaManager.ExecLuaFunction(IO.Path.GetFileNameWithoutExtension(m_FiniteStateMachineList(i).sLuaPath), 0, {i + 1})
            End If
        Next
    End Sub

    Friend Sub ResetFiniteStateMachineTimer()
        m_FiniteStateMachineTimer.Stop()
    End Sub

End Class
