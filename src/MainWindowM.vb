' Sets up the program's runtime environment on construction and keeps the resulting paths,
' instance number and licence key values. The constructor resolves the data root and its Config,
' Script, Temp and Resources folders, points IniFile at the main ini, and claims an instance slot.
' It then starts a fresh log, loads the message file for the configured language, checks the
' licence key and finally initializes LuaManager. Running instances are tracked across processes
' as a bit mask in the main ini's General/Instances value, alongside a named mutex; Close clears
' this instance's bit.
Imports System.Windows
Imports Effector.Plugin.Interface
Imports Effector.Plugin.Lib

Public Class MainWindowM
    ''' <summary>
    ''' Upper bound for instance slots, returned by GetMaxInstances; with 1, a second copy gets a
    ''' slot only if bit 1 is clear in the mask.
    ''' </summary>
    Private Const MAX_INST As Integer = 1

    Dim m_objMutex As System.Threading.Mutex
    Dim m_sDataRoot As String = String.Empty
    Dim m_sDataDir As String = String.Empty
    Dim m_sConfigDir As String = String.Empty
    Dim m_sScriptDir As String = String.Empty
    Dim m_nDebug As Integer = 0

    Dim m_bFirstInstance As Boolean = False
    Dim m_nInstance As Integer = 0
    Dim m_nUserLevel As Integer = 1
    Dim m_nKeyLevel As Integer = 0
    Dim m_nKeyOpt1 As UInt32 = 0
    Dim m_nKeyOpt2 As UInt32 = 0
    Dim m_sTempDir As String
    Dim m_sResourcesRoot As String
    Dim m_sLogFile As String

    Friend ReadOnly Property sDataRoot As String
        Get
            Return m_sDataRoot
        End Get
    End Property

    Friend ReadOnly Property sDataDir As String
        Get
            Return m_sDataDir
        End Get
    End Property

    Public ReadOnly Property sConfigDir As String
        Get
            Return m_sConfigDir
        End Get
    End Property

    Public ReadOnly Property sScriptDir As String
        Get
            Return m_sScriptDir
        End Get
    End Property

    Public ReadOnly Property DebugLevel As Integer
        Get
            Return m_nDebug
        End Get
    End Property

    Friend ReadOnly Property bFirstInstance As Boolean
        Get
            Return m_bFirstInstance
        End Get
    End Property

    Friend ReadOnly Property nInstance As Integer
        Get
            Return m_nInstance
        End Get
    End Property

    Friend ReadOnly Property nUserLevel As Integer
        Get
            Return m_nUserLevel
        End Get
    End Property

    Friend ReadOnly Property nKeyLevel As Integer
        Get
            Return m_nKeyLevel
        End Get
    End Property

    Friend ReadOnly Property nKeyOpt1 As Integer
        Get
            Return CInt(m_nKeyOpt1)
        End Get
    End Property

    Friend ReadOnly Property nKeyOpt2 As Integer
        Get
            Return CInt(m_nKeyOpt2)
        End Get
    End Property

    Friend ReadOnly Property sVersion As String
        Get
            Return My.Application.Info.Version.Major.ToString() + "."c + My.Application.Info.Version.Minor.ToString() + ChrW(96 + My.Application.Info.Version.Build).ToString() + My.Application.Info.Version.Revision.ToString()
        End Get
    End Property

    Friend ReadOnly Property sTempDir As String
        Get
            Return m_sTempDir
        End Get
    End Property
    Friend ReadOnly Property sResourcesRoot As String
        Get
            Return m_sResourcesRoot
        End Get
    End Property

    Friend ReadOnly Property sLogFile As String
        Get
            Return m_sLogFile
        End Get
    End Property

    Public Sub New()
        InitializeOblanorEnvironment()
    End Sub

    Private Sub InitializeOblanorEnvironment()
        m_sDataRoot = System.AppDomain.CurrentDomain.BaseDirectory
        ' DataRoot.Ini in the base directory may redirect the data root; a zero return means
        ' nothing was read, and the base directory is put back.
        If GenInterface.GetPrivateProfileString("Data", "DataRoot", "", m_sDataRoot, m_sDataRoot + "\DataRoot.Ini") = 0 Then
            m_sDataRoot = System.AppDomain.CurrentDomain.BaseDirectory
        End If
        m_sConfigDir = m_sDataRoot + "\Config"
        m_sScriptDir = m_sDataRoot + "\Script"
        m_sTempDir = m_sDataRoot + "\Temp"
        ' IniFile must point at the main ini before ManageInstance runs, because that method reads
        ' and writes the instance mask there.
        IniFile.SetIniFile(m_sConfigDir + "\Effector.ini")

        m_sResourcesRoot = m_sDataRoot + "\Resources"

        ManageInstance()

        ' The instance number is known only after ManageInstance; instance 2 logs to
        ' Temp\Effector2.txt.
        m_sLogFile = m_sTempDir + "\" + "Effector#.txt".Replace("#", m_nInstance.ToString())
        Lua_General.SetLogPath(m_sLogFile)
        ' The previous run's log is kept as a .bak copy and then removed, so each run starts an
        ' empty log; a failure here is only logged.
        If Io.File.Exists(m_sLogFile) Then
            Try
                Io.File.Copy(m_sLogFile, m_sLogFile + ".bak", True)
                Io.File.Delete(m_sLogFile)
            Catch ex As Exception
                Lua_General.OblanorOutLog("Old log delete failed!" + ex.Message)
            End Try

        End If
        Dim sMsg As String = "User " & System.Environment.MachineName & "\" & System.Environment.UserName & " (" & nInstance.ToString() & ")" & vbLf & My.Application.Info.Title.ToString() + " ver. " + My.Application.Info.Version.Major.ToString() + "."c + My.Application.Info.Version.Minor.ToString() + ChrW(96 + My.Application.Info.Version.Build).ToString() + My.Application.Info.Version.Revision.ToString()
        Lua_General.OblanorOutLog(sMsg)

        Dim sLang As String = String.Empty
        IniFile.GetMainPrivateProfileString("General","Messages","",sLang)
        Dim sMsgFile As String = "Eng.txt"
        Dim i As Integer = 1
        Dim lang As Language = IniFile.GetMainPrivateProfileLanguage("Languages", i)
        ' Language entries are read by index from 1 until none is returned. The first whose name
        ' matches the General/Messages setting, ignoring case, supplies the message file;
        ' otherwise Eng.txt is used.
        While Not IsNothing(lang)
            If String.Compare(lang.Name, sLang, True) = 0 Then
                sMsgFile = lang.FilePath
                Exit While
            End If
            i += 1
            lang = IniFile.GetMainPrivateProfileLanguage("Languages", i)
        End While
        Dim sFileMsg As String = m_sDataRoot + "\Messages\" + sMsgFile

        Dim bOk As Boolean = OblanorInterface.OblanorLoadMessages(sFileMsg)
        If Not bOk Then
            Lua_General.OblanorOutLog("Error in OblanorLoadMessages")
        End If

        Dim sLic As String = ""

        ' The licence file name comes from the main ini, defaulting to Effector.lic, and its
        ' Licence/Key entry is handed to OblanorSetKey before the level and options are queried.
        IniFile.GetMainPrivateProfileString("General", "Licence", "Effector.lic", sLic)
        Dim sLicFile As String = sConfigDir + "\" + sLic
        Dim szKey As String = ""
        GenInterface.GetPrivateProfileString("Licence", "Key", "", szKey, sLicFile)

        OblanorInterface.OblanorSetKey(szKey)
        ' And, not AndAlso, so the option values are fetched even when the level call fails.
        Dim bRet As Boolean = OblanorInterface.OblanorGetKeyLevel(7375, 2706, 1, m_nKeyLevel) And
                              OblanorInterface.OblanorGetKeyOptions(7375, 2706, 1, m_nKeyOpt1, m_nKeyOpt2)

        ' Without a valid key the process stops with End, before Lua is loaded.
        If Not bRet Then
            Lua_General.OblanorOutLog("Key or Licence Problem (" + (-nKeyLevel).ToString() + ")")
            MessageBox.Show(String.Format(OblanorInterface.OblanorMsg(201), (-nKeyLevel).ToString()), "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Lua_General.OblanorOutLog("Exit")
            End
        End If

        LuaManager.Init()
    End Sub

    Private Sub ManageInstance()
        Dim bNewMutex As Boolean
        Try
            ' The Global\ prefix makes the mutex name visible across sessions; a failure to create
            ' it is treated like an existing mutex.
            m_objMutex = New System.Threading.Mutex(False, "Global\Effector", bNewMutex)
        Catch
            bNewMutex = False
        End Try
        m_bFirstInstance = bNewMutex
        ' The process that creates the mutex becomes instance 1 and writes the mask as 1, dropping
        ' bits left by processes that ended without Close.
        If bNewMutex Then
            m_nInstance = 1
            IniFile.WriteMainPrivateProfileString("General", "Instances", m_nInstance.ToString())
        Else
            Dim nMaxInst As Integer = GetMaxInstances()
            Dim val As Integer = IniFile.GetMainPrivateProfileInt("General", "Instances", 0)
            m_nInstance = 1
            Dim n As Integer = 1
            ' Finds the lowest clear bit in the mask: with mask 1, bit 1 is set, so the instance
            ' becomes 2 and bit 2 is clear. The search also stops once the instance passes
            ' MAX_INST.
            While (val And n) <> 0 And m_nInstance <= MAX_INST
                m_nInstance += 1
                n = n * 2
            End While
            ' With no free slot, the first other process named EffectorR32, or failing that
            ' EffectorR64, has its main window shown, and this process ends with End.
            If m_nInstance > nMaxInst Then
                Dim bMainRunning As Boolean = False
                Dim procs() As Process = Process.GetProcessesByName("EffectorR32")
                For Each p As Process In procs
                    If p.Id = Process.GetCurrentProcess.Id Then Continue For
                    bMainRunning = True
                    GenInterface.ShowWindow(p.MainWindowHandle, 1)
                    Exit For
                Next
                If Not bMainRunning Then
                    procs = Process.GetProcessesByName("EffectorR64")
                    For Each p As Process In procs
                        If p.Id = Process.GetCurrentProcess.Id Then Continue For
                        bMainRunning = True
                        GenInterface.ShowWindow(p.MainWindowHandle, SW.RESTORE)
                        Exit For
                    Next
                End If
                End
            End If
            ' Sets this instance's bit: instance 2 adds 1 << 1 = 2, so mask 1 becomes 3.
            val = val + (1 << (m_nInstance - 1))
            IniFile.WriteMainPrivateProfileString("General", "Instances", val.ToString())
        End If
    End Sub

    ''' <summary>
    ''' GetKeyOption1 treats the first option as a level and passes when it is at least the given
    ''' value; GetKeyOption2 needs an exact match.
    ''' </summary>
    Friend Function GetKeyOption1(ByVal nKeyOpt1 As Integer) As Boolean
        Return m_nKeyOpt1 >= nKeyOpt1
    End Function

    Friend Function GetKeyOption2(ByVal nKeyOpt2 As Integer) As Boolean
        Return m_nKeyOpt2 = nKeyOpt2
    End Function

    Friend Function GetMaxInstances() As Integer
        Return MAX_INST
    End Function

    Friend Sub Close()
        ' Waits up to one second for the mutex before updating the mask, then subtracts this
        ' instance's bit, so instance 1 leaving mask 1 writes 0.
        m_objMutex.WaitOne(1000)
        Dim val As Integer = IniFile.GetMainPrivateProfileInt("General", "Instances", 0)
        val = val - (1 << (m_nInstance - 1))
        IniFile.WriteMainPrivateProfileString("General", "Instances", val.ToString())
        m_objMutex.ReleaseMutex()
        If Not IsNothing(m_objMutex) Then
            m_objMutex.Close()
        End If
    End Sub

End Class
