' Builds the main window's back end in a fixed order: machine manager, optional plugin UI and Lua
' hooks, Lua globals, state machine manager and optional Redis link. Plugins are loaded through a
' MEF loader from the data root's Plugin folder and are picked by tag. A 500 ms timer keeps the
' window faint until the splash screen closes, driven by the render signal from the view. OnClose
' shuts the managers down before the window closes.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports Effector.Plugin.Interface
Imports Effector.Plugin.Lib

Public Class MainWindowVM
	Inherits VMBase


    Friend m_PluginTestInfo As Integer = 764
    Dim m_MainWindowM As MainWindowM
    Dim m_FiniteStateMachineManager As FiniteStateMachineManager
    Dim m_MachineManager As MachineManager
    Dim m_RedisManager As RedisManager

	Friend ReadOnly Property MainWindowM As MainWindowM
		Get
			Return m_MainWindowM
		End Get
	End Property


    Friend ReadOnly Property FiniteStateMachineManager As FiniteStateMachineManager
        Get
            Return m_FiniteStateMachineManager
        End Get
    End Property


    Friend ReadOnly Property MachineManager As MachineManager
        Get
            Return m_MachineManager
        End Get
    End Property

    Friend ReadOnly Property RedisManager As RedisManager
        Get
            Return m_RedisManager
        End Get
    End Property


	Public ReadOnly Property ContentPanel As Panel
        Get
            Return m_ContentPanel
        End Get
    End Property

	Public ReadOnly Property ContentMenu As Panel
        Get
            Return m_ContentMenu
        End Get
    End Property


    Public ReadOnly Property Window_Opacity As Double
        Get
            Return m_Window_Opacity
        End Get
    End Property


    Public ReadOnly Property sTitle As String
        Get
            Return OblanorMsg(1)
        End Get
    End Property


    Private m_SplashScreen_Timer As New DispatcherTimer
    ''' <summary>
    ''' Stays 0 until the view reports rendering, then counts timer ticks; the splash closes once
    ''' the count is above 1.
    ''' </summary>
    Private m_WaitAfterRender As Int32 = 0
    ''' <summary>
    ''' Starts at 0.2 so the window stays faint behind the splash; it becomes 1 when there is no
    ''' splash or when the splash closes.
    ''' </summary>
    Private m_Window_Opacity As Double = 0.2
    Private m_Loader As New MEFLoader()

    Public Sub New()
        Map.BeginInit(Me)


        m_SplashScreen_Timer.Interval = New TimeSpan(0, 0, 0, 0, 500)
        AddHandler m_SplashScreen_Timer.Tick, AddressOf SplashScreenTimer_Tick
        ' The timer runs only when a splash exists. Without one, the window is opaque at once.
        If IsNothing(refSplashScreen) = False Then m_SplashScreen_Timer.Start() Else m_Window_Opacity = 1


        m_MainWindowM = New MainWindowM()
        m_MachineManager = New MachineManager()
        m_MachineManager.Init()


        Dim sPluginName As String = ""
        ' A plugin is used only when the ini read returns a positive length and the name is not
        ' blank. Its resource dictionary is merged before the menu and project controls are built,
        ' so resources they look up when created are already present.
        If IniFile.GetMainPrivateProfileString(ConstIni.S_GENERAL, ConstIni.K_PLUGINNAME, "", sPluginName) > 0 AndAlso String.IsNullOrWhiteSpace(sPluginName) = False Then
            Dim colorDictionary As IPluginControl = GetDictionary(Of IPluginControl)(sPluginName)
            Application.Current.Resources.MergedDictionaries.Add(colorDictionary)

            Dim MainMenu As IPluginControl = GetControlByName(Of IPluginControl)(sPluginName, "MainMenu")
            m_ContentMenu = MainMenu


            Dim refPluginLuaManager As IPluginLuaManager = refMainWindowVM.GetLuaManager(Of IPluginLuaManager)(sPluginName)

            refPluginLuaManager.PlgInit(LuaManager.state)

            Dim Project As IPluginControl = GetControlByName(Of IPluginControl)(sPluginName, "Project")
            m_ContentPanel = Project

        End If

        ' The EFFECTOR table is created before its INIPATH entry is set. A config dir of
        ' C:\App\Config gives C:\App\Config\Effector.ini.
        LuaManager.CreateGlobTable("EFFECTOR")
        LuaManager.SetGlobVar("EFFECTOR.INIPATH", refMainWindowVM.MainWindowM.sConfigDir & "\" & ConstIni.INI_FILE_NAME)


        m_FiniteStateMachineManager = New FiniteStateMachineManager()

        ' Redis is set up only when Enabled is exactly 1; otherwise RedisManager stays Nothing and
        ' callers must check it.
        If IniFile.GetMainPrivateProfileInt(ConstIni.S_REDIS, ConstIni.K_ENABLED, 0) = 1 Then
            m_RedisManager = New RedisManager()
        End If

    End Sub

    Friend Sub ContentRendered()
        m_WaitAfterRender = 1
    End Sub


    Friend Function OnClose() As Boolean
        ' The state machine timer is reset only when its manager exists; Lua, machine manager and
        ' model are closed in every case. It always returns True, so the view always closes.
        If IsNothing(FiniteStateMachineManager) = False Then FiniteStateMachineManager.ResetFiniteStateMachineTimer()
        LuaManager.Close()
        m_MachineManager.Close()
        m_MainWindowM.Close()

        Return True
    End Function

    Private Sub SplashScreenTimer_Tick()


        ' Trace: rendering sets the counter to 1, the next tick raises it to 2, and the tick after
        ' that sees 2. That tick makes the window opaque, closes the splash, clears its reference
        ' and stops the timer, so the splash goes 500 to 1000 ms after rendering. Ticks before
        ' rendering do nothing.
        If m_WaitAfterRender > 1 Then
            m_Window_Opacity = 1
            ' Window_Opacity has no setter, so the binding learns of the change only through this
            ' notification.
            NotifyPropertyChanged("Window_Opacity")
            refSplashScreen.Close()

            SetRefSplashScreen(Nothing)
            m_SplashScreen_Timer.Stop()
        ElseIf m_WaitAfterRender > 0 Then
            m_WaitAfterRender += 1
        End If

    End Sub


    Private Function GetPathByName(sPluginFileName As String) As String
        ' Example: data root D:\Eff and file Ui.dll give D:\Eff\Plugin\Ui.dll.
        Return MainWindowM.sDataRoot & "\Plugin\" & sPluginFileName
    End Function

    Friend Function GetControlByName(Of T)(sPluginFileName As String, sPluginTagName As String) As Panel

        ' Only the first export with the tag is taken. It is kept only when its direct base type
        ' is exactly Panel or Grid, compared by full name, so a type derived from a Grid subclass
        ' yields Nothing.
        Dim refPluginType As Object = m_Loader.LoadByTag(Of T)(GetPathByName(sPluginFileName), sPluginTagName).FirstOrDefault()
        Dim ctl As Panel = Nothing

        If refPluginType.GetType().BaseType.FullName = GetType(Panel).FullName OrElse refPluginType.GetType().BaseType.FullName = GetType(Grid).FullName Then
            ctl = TryCast(refPluginType, Panel)
        End If

        Return ctl

    End Function

    Friend Function GetDictionary(Of T)(sPluginFileName As String) As ResourceDictionary

        Dim refPluginType As Object = m_Loader.LoadByTag(Of T)(GetPathByName(sPluginFileName), "Dictionary").FirstOrDefault()

        ' CType from Object raises InvalidCastException when the export is not a
        ' ResourceDictionary; the Lua manager lookup below works the same way.
        Return CType(refPluginType, ResourceDictionary)

    End Function


    Friend Function GetLuaManager(Of T)(sPluginFileName As String) As IPluginLuaManager

        Dim refPluginType As Object = m_Loader.LoadByTag(Of T)(GetPathByName(sPluginFileName), "LuaManager").FirstOrDefault()


        Return CType(refPluginType, IPluginLuaManager)

    End Function


    Private m_ContentPanel As Panel
    Private m_ContentMenu As Panel

End Class
