''' <summary>
''' Holds the process-wide main window view model and splash screen, which other modules such as the
''' Lua bindings read through refMainWindowVM. BeginInit stores the view model and EndInit only
''' reports whether one is set. The setters return whether the stored reference is not Nothing.
''' </summary>
Friend Module Map
    Private m_refMainWindowVM As MainWindowVM
    Private m_refSplashScreen As SplashScreen

    Public ReadOnly Property refMainWindowVM As MainWindowVM
        Get
            Return m_refMainWindowVM
        End Get
    End Property
    Public ReadOnly Property refSplashScreen As SplashScreen
        Get
            Return m_refSplashScreen
        End Get
    End Property
    Friend Function SetRefSplashScreen(SplashScreen As SplashScreen) As Boolean
        m_refSplashScreen = SplashScreen
        Return Not IsNothing(m_refSplashScreen)
    End Function
    Friend Function BeginInit(MainWindowVM As MainWindowVM) As Boolean
        m_refMainWindowVM = MainWindowVM
        Return Not IsNothing(m_refMainWindowVM)
    End Function
    Friend Function EndInit() As Boolean
        Return Not IsNothing(m_refMainWindowVM)
    End Function
End Module
