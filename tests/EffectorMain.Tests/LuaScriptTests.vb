Imports Xunit

Public Class LuaScriptTests

    <Fact>
    Public Sub ScriptUsesGeneralFunctionsAndLeavesGlobals()
        Dim Root As New TestRoot("")
        Root.WriteFile("a.txt", "12345")
        Dim sScript As String = Root.WriteFile("Job.lua", "
EntOutLog('script started')
local sCopy = ROOT .. '/b.txt'
copied = EntCopyFile(ROOT .. '/a.txt', sCopy)
exists = EntFileExists(sCopy)
length = EntFileLength(sCopy)
deleted = EntDeleteFile(sCopy)
gone = not EntFileExists(sCopy)
isdir = EntExistsDirectory(ROOT)
local parts = EntSplitString('a;b;;c', ';')
parts_count = #parts
fourth = parts[4]
inipath = EFFECTOR.INIPATH
")
        Assert.True(LuaManager.Init())
        Assert.True(LuaManager.CreateGlobTable("EFFECTOR"))
        Assert.True(LuaManager.SetGlobVar("EFFECTOR.INIPATH", IniFile.sPath))
        Assert.True(LuaManager.SetGlobVar("ROOT", Root.sRoot))

        Assert.True(LuaManager.ExecFile(sScript))

        For Each sName As String In {"copied", "exists", "deleted", "gone", "isdir"}
            Dim bValue As Boolean = False
            Assert.True(LuaManager.GetGlobVar(sName, bValue), sName)
            Assert.True(bValue, sName)
        Next
        Dim nValue As Integer
        Assert.True(LuaManager.GetGlobVar("length", nValue))
        Assert.Equal(5, nValue)
        Assert.True(LuaManager.GetGlobVar("parts_count", nValue))
        Assert.Equal(4, nValue)
        Dim sValue As String = ""
        Assert.True(LuaManager.GetGlobVar("fourth", sValue))
        Assert.Equal("c", sValue)
        Assert.True(LuaManager.GetGlobVar("EFFECTOR.INIPATH", sValue))
        Assert.Equal(IniFile.sPath, sValue)
        Assert.True(LuaManager.GetGlobVar("inipath", sValue))
        Assert.Equal(IniFile.sPath, sValue)
        Assert.Contains("script started", Root.sLog())
    End Sub

    <Fact>
    Public Sub ExecLuaFunctionCallsTableFunctionWithParameters()
        Dim Root As New TestRoot("")
        Dim sScript As String = Root.WriteFile("Table.lua", "
Calc = {}
function Calc.Run(n, d, s, b)
  sum = n + d
  text = s
  flag = b
end
")
        Assert.True(LuaManager.Init())
        Assert.True(LuaManager.ExecFile(sScript))

        Assert.True(LuaManager.ExecLuaFunction("Calc.Run", 0, {2, 0.5, "text", True}))

        Dim dSum As Double
        Assert.True(LuaManager.GetGlobVar("sum", dSum))
        Assert.Equal(2.5, dSum)
        Dim sText As String = ""
        Assert.True(LuaManager.GetGlobVar("text", sText))
        Assert.Equal("text", sText)
        Dim bFlag As Boolean
        Assert.True(LuaManager.GetGlobVar("flag", bFlag))
        Assert.True(bFlag)
    End Sub

    <Fact>
    Public Sub MissingScriptAndMissingFunctionAreLoggedAndFail()
        Dim Root As New TestRoot("")
        Assert.True(LuaManager.Init())
        ' A script's results stay on the stack, so the load error is not at its bottom.
        Assert.True(LuaManager.ExecFile(Root.WriteFile("Result.lua", "return 'result'")))

        Assert.False(LuaManager.ExecFile(Root.sRoot & "\Script\NoSuch.lua"))
        Assert.Contains("Fail loading file: " & Root.sRoot & "\Script\NoSuch.luaERROR:cannot open", Root.sLog())

        Assert.False(LuaManager.ExecLuaFunction("NoSuchFunction", 0, {1}))
        Assert.Contains("Fail calling function: NoSuchFunction", Root.sLog())
    End Sub

End Class
