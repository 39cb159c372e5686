Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Xunit

Public Class IniTests

    <Fact>
    Public Sub DoubleIgnoresCommentAndCulture()
        Dim Root As New TestRoot("[Axis]
Gain = 2.5 ; gain of axis 1
Bad=fast
")
        Dim Culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("it-IT")
        Try
            Assert.Equal(2.5, IniFile.GetMainPrivateProfileDouble("axis", "GAIN", 1.5))
            Assert.Equal(1.5, IniFile.GetMainPrivateProfileDouble("Axis", "Bad", 1.5))
            Assert.Equal(1.5, IniFile.GetMainPrivateProfileDouble("Axis", "Missing", 1.5))
        Finally
            Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Public Sub WinPosReadsFiveFieldsAndReportsBadOnes()
        Dim Root As New TestRoot("[General]
Good=1,10,20,800,600
BadTop=0,10,x,800,600
Short=1,2,3
")
        Dim nFlag, nLeft, nTop, nWidth, nHeight As Integer
        Assert.True(IniFile.GetMainPrivateProfileWinPos("General", "Good", nFlag, nLeft, nTop, nWidth, nHeight))
        Assert.Equal({1, 10, 20, 800, 600}, {nFlag, nLeft, nTop, nWidth, nHeight})

        Assert.False(IniFile.GetMainPrivateProfileWinPos("General", "BadTop", nFlag, nLeft, nTop, nWidth, nHeight))
        Assert.Equal({0, 10, 0, 800, 600}, {nFlag, nLeft, nTop, nWidth, nHeight})

        nFlag = 7 : nLeft = 7 : nTop = 7 : nWidth = 7 : nHeight = 7
        Assert.False(IniFile.GetMainPrivateProfileWinPos("General", "Short", nFlag, nLeft, nTop, nWidth, nHeight))
        Assert.Equal({7, 7, 7, 7, 7}, {nFlag, nLeft, nTop, nWidth, nHeight})

        Assert.True(IniFile.WriteMainPrivateProfileWinPos("General", "WinPlace", 0, 5, 6, 640, 480))
        Assert.True(IniFile.GetMainPrivateProfileWinPos("General", "WinPlace", nFlag, nLeft, nTop, nWidth, nHeight))
        Assert.Equal({0, 5, 6, 640, 480}, {nFlag, nLeft, nTop, nWidth, nHeight})
        Assert.Contains("Short=1,2,3", File.ReadAllText(Path.Combine(Root.sRoot, "Config", "Effector.ini")))
    End Sub

    <Fact>
    Public Sub LanguagesAreScannedUpToTheFirstMissingIndex()
        Dim Root As New TestRoot("[Languages]
1=Eng,Eng.txt
2=Ita, Ita.txt
4=Deu,Deu.txt
")
        Dim Lang As Language = IniFile.GetMainPrivateProfileLanguage("Languages", 2)
        Assert.Equal("Ita", Lang.Name)
        Assert.Equal("Ita.txt", Lang.FilePath)
        Assert.Equal("Eng", IniFile.GetMainPrivateProfileLanguage("Languages", 1).Name)
        Assert.Null(IniFile.GetMainPrivateProfileLanguage("Languages", 3))
    End Sub

    <Fact>
    Public Sub LuaScriptReadsAndWritesMainAndOtherIni()
        Dim Root As New TestRoot("[General]
Speed=12.5
Name=Cell A
")
        Dim sOther As String = Root.WriteFile("Other.ini", "[Tool]
Length=100.25
Kind=drill
")
        Dim sScript As String = Root.WriteFile("Ini.lua", "
speed = EntGetMainNumberFromIni('General', 'Speed', 0)
name = EntGetMainStringFromIni('General', 'Name', '')
written_main = EntWriteMainStringToIni('General', 'Mode', 'auto')
length = EntGetNumberFromIni('Tool', 'Length', 0, OTHER)
missing = EntGetNumberFromIni('Tool', 'Missing', 2.5, OTHER)
kind = EntGetStringFromIni('Tool', 'Kind', '', OTHER)
written_other = EntWriteStringToIni('Tool', 'Kind', 'mill', OTHER)
kind_after = EntGetStringFromIni('Tool', 'Kind', '', OTHER)
inifile = EntGetIniFile()
")
        Assert.True(LuaManager.Init())
        Assert.True(LuaManager.SetGlobVar("OTHER", sOther))
        Assert.True(LuaManager.ExecFile(sScript))

        Dim dValue As Double
        Assert.True(LuaManager.GetGlobVar("speed", dValue))
        Assert.Equal(12.5, dValue)
        Assert.True(LuaManager.GetGlobVar("length", dValue))
        Assert.Equal(100.25, dValue)
        Assert.True(LuaManager.GetGlobVar("missing", dValue))
        Assert.Equal(2.5, dValue)
        Dim sValue As String = ""
        Assert.True(LuaManager.GetGlobVar("name", sValue))
        Assert.Equal("Cell A", sValue)
        Assert.True(LuaManager.GetGlobVar("kind", sValue))
        Assert.Equal("drill", sValue)
        Assert.True(LuaManager.GetGlobVar("kind_after", sValue))
        Assert.Equal("mill", sValue)
        Assert.True(LuaManager.GetGlobVar("inifile", sValue))
        Assert.Equal(IniFile.sPath, sValue)
        Dim bWritten As Boolean
        Assert.True(LuaManager.GetGlobVar("written_main", bWritten))
        Assert.True(bWritten)
        Dim sMode As String = ""
        IniFile.GetMainPrivateProfileString("General", "Mode", "", sMode)
        Assert.Equal("auto", sMode)
    End Sub

End Class
