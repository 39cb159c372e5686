Imports System.IO
Imports Xunit

Public Class MachineTests

    <Fact>
    Public Sub SimulatedMachinesReadBackWhatIsWritten()
        Dim sFolder1 As String = Path.Combine(Path.GetTempPath(), "EffectorNc1" & Guid.NewGuid().ToString("N"))
        ' The second folder reuses the first folder's GUID suffix, so the two machines' folders
        ' are told apart only by their prefix.
        Dim sFolder2 As String = sFolder1.Replace("EffectorNc1", "EffectorNc2")
        Directory.CreateDirectory(sFolder1)
        Directory.CreateDirectory(sFolder2)
        ' With NcSimulate=1, each MachineN entry names a folder, and files copied to that machine
        ' end up in that folder.
        Dim Root As New TestRoot("[NC]
NcSimulate=1
Machine1=" & sFolder1 & "
Machine2=" & sFolder2 & "
")
        Dim Manager As New MachineManager()
        Manager.Init()
        ' One entry per MachineN key, in key order, so index 0 is Machine1.
        Assert.Equal(2, Manager.MachineList.Count)
        Dim Nc1 = Manager.MachineList(0)
        Dim Nc2 = Manager.MachineList(1)

        Assert.True(Nc1.WriteShortVar(100, -12, 1))
        Assert.True(Nc2.WriteDoubleVar(200, 3.25, 1))
        Assert.True(Nc2.WriteBitVar(300, 3, True, 1))
        Dim nValue As Short
        Dim dValue As Double
        Dim bValue As Boolean
        Assert.True(Nc1.ReadShortVar(100, nValue, 1))
        Assert.Equal(CShort(-12), nValue)
        ' Nc2 reads 0 for variable 100, so each simulated machine keeps its own variables and
        ' Nc1's write does not reach it.
        Assert.True(Nc2.ReadShortVar(100, nValue, 1))
        Assert.Equal(CShort(0), nValue)
        Assert.True(Nc2.ReadDoubleVar(200, dValue, 1))
        Assert.Equal(3.25, dValue)
        Assert.True(Nc2.ReadBitVar(300, 3, bValue, 1))
        Assert.True(bValue)

        Dim sLocal As String = Root.WriteFile("part.nc", "G0 X0")
        Assert.True(Nc1.CopyFileToNc(sLocal, "part.nc"))
        ' The copy lands under the machine's folder with the target name given.
        Assert.Equal("G0 X0", File.ReadAllText(Path.Combine(sFolder1, "part.nc")))

        ' After Close, a machine already taken from the list refuses reads.
        Manager.Close()
        Assert.False(Nc1.ReadShortVar(100, nValue, 1))
    End Sub

    <Fact>
    Public Sub MachineThatDoesNotConnectStaysNothingAtItsPlace()
        Dim Root As New TestRoot("[NC]
NcSimulate=0
Machine1=NC1
")
        Dim Manager As New MachineManager()
        Manager.Init()

        Assert.Equal(1, Manager.MachineList.Count)
        ' The failed machine keeps its slot as Nothing, so list index still matches machine
        ' number.
        Assert.Null(Manager.MachineList(0))
        Assert.Contains("Machine 1 (NC1) not connected", Root.sLog())
    End Sub

End Class
