Imports NGP_COMM_DLL.NC

''' <summary>
''' One NC_generic for each [NC] MachineN entry, numbered from 1 and read up to the first missing.
''' A machine that does not connect stays Nothing at its place, so machine n is always
''' MachineList(n - 1).
''' </summary>
Public Class MachineManager

    Private m_MachineList As New List(Of NC_generic)

    Friend ReadOnly Property MachineList As List(Of NC_generic)
        Get
            Return m_MachineList
        End Get
    End Property

    Friend Sub Init()
        Dim bSimulate As Boolean = IniFile.GetMainPrivateProfileInt(ConstIni.S_NC, ConstIni.K_NC_SIMULATE, 0) = 1
        Dim sMachine As String = ""
        Dim i As Integer = 1
        While IniFile.GetMainPrivateProfileString(ConstIni.S_NC, ConstIni.K_MACHINE & i.ToString(), "", sMachine) > 0
            Dim oNc As New NC_generic
            If oNc.Connect(sMachine, bSimulate) Then
                m_MachineList.Add(oNc)
            Else
                Lua_General.OblanorOutLog("Machine " & i & " (" & sMachine & ") not connected: " & oNc.ErrMsg)
                m_MachineList.Add(Nothing)
            End If
            i += 1
        End While
    End Sub

    Friend Sub Close()
        For Each oNc As NC_generic In m_MachineList
            If Not IsNothing(oNc) Then oNc.Disconnect()
        Next
    End Sub

End Class
