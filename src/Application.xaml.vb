Imports System.Windows

''' <summary>
''' Logica di interazione per Application.xaml
''' </summary>
Partial Public Class Application
    Inherits System.Windows.Application


    ''' <summary>
    ''' Metodo eseguito all'avvio dell'applicazione.
    ''' </summary>
    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)
        ShutdownMode = ShutdownMode.OnMainWindowClose

        ' The splash appears only when the program starts without command-line arguments; any
        ' argument skips it.
        If e.Args.Count = 0 Then
            Dim spl As SplashScreen = New SplashScreen()


            MainWindow = spl
            MainWindow.Show()

            Map.SetRefSplashScreen(spl)
        End If


        ' Assigning the main window here makes it, not the splash, the window whose closing ends
        ' the application.
        MainWindow = New MainWindowV()
        MainWindow.Show()


    End Sub



End Class
