Imports System.IO
Imports System.Reflection
Imports Xunit

Public Class ProcessTests

    <Fact>
    Public Sub ExecProcessWaitsAndPassesItsArguments()
        Dim Root As New TestRoot("")
        ' The tool writes its arguments to its own path plus ".args" and exits with 3.
        Dim sTool As String = Root.WriteTool()

        Assert.True(ExecProcessManager.ExecProcess(sTool, "main", "a b"))

        ' The file exists once ExecProcess returns, so the call waited for the tool. A leading "1"
        ' comes before the given arguments, and "a b" arrives as one argument.
        Assert.Equal({"1", "main", "a b"}, File.ReadAllLines(sTool & ".args"))
    End Sub

    <Fact>
    Public Sub AsyncRunIsCheckedAndEndedByTheNext()
        Dim Root As New TestRoot("")
        Dim sTool As String = Root.WriteTool()
        ' Another test may have run a process already; this one starts from none.
        Dim ExecProcessField As FieldInfo = GetType(SupervisorFunctions).Assembly.GetType("Effector.Main.ExecProcessManager").GetField("m_ExecProcess", BindingFlags.NonPublic Or BindingFlags.Static)
        ' The static field holds the current async process; clearing it puts the manager into its
        ' no-process state.
        ExecProcessField.SetValue(Nothing, Nothing)
        Dim bHasExited As Boolean = True
        Dim nExitCode As Integer = -1
        Assert.False(ExecProcessManager.CheckExecProcessAsync(bHasExited, nExitCode))

        ' "slow" keeps the tool asleep for 30 s, so it is still running at the check.
        Assert.True(ExecProcessManager.ExecProcessAsync(sTool, "slow", ""))
        ' The id is read while the manager still holds the process object.
        Dim nFirstId As Integer = CType(ExecProcessField.GetValue(Nothing), Process).Id
        Assert.True(ExecProcessManager.CheckExecProcessAsync(bHasExited, nExitCode))
        Assert.False(bHasExited)

        Assert.True(ExecProcessManager.ExecProcessAsync(sTool, "main", "second"))
        ' The first run is killed and released, so it can only be looked for by its id.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Not Process.GetProcesses().Any(Function(Proc) Proc.Id = nFirstId), 5000))
        ' The second run exits with the tool's code 3. WaitForExitCode gives -1 if the run has not
        ' exited after fifty polls.
        Assert.Equal(3, TestRoot.WaitForExitCode(AddressOf ExecProcessManager.CheckExecProcessAsync))
        ' The second run overwrote the args file that the killed first run had written before
        ' sleeping.
        Assert.Equal({"1", "main", "second"}, File.ReadAllLines(sTool & ".args"))
    End Sub

End Class
