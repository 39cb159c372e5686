' Code-behind for the main window: it binds the window to a new view model and gives the base
' class the General section, the WinPlace key and the ini file path. It passes the rendered event
' on to the view model, and closes only after the view model's shutdown steps return True.
Imports System.Windows
Imports System.Windows.Controls
Imports Effector.Plugin.Lib

Public Class MainWindowV
    Private m_MainWindowVM As MainWindowVM = New MainWindowVM()


    Public Sub New()
        InitializeComponent()

        Me.DataContext = m_MainWindowVM
        SetPlacementAppName(ConstIni.S_GENERAL)
        SetPlacementKeyName(ConstIni.K_WINPLACE)
        SetPlacementFileName(IniFile.sPath)


    End Sub

    Protected Overrides Sub OnContentRendered(e As EventArgs)
        MyBase.OnContentRendered(e)
        m_MainWindowVM.ContentRendered()
    End Sub

    ''' <summary>
    ''' Running this as well as the override is harmless, because the view model only sets its
    ''' render counter to 1.
    ''' </summary>
    Private Sub MainWindowV_ContentRendered(sender As Object, e As EventArgs)
		m_MainWindowVM.ContentRendered()
	End Sub

    Public Overrides Sub OnCloseButtonClick(sender As Object, e As RoutedEventArgs)


		  If Me.m_MainWindowVM.OnClose() = True Then
			  OblanorOutLog("Exit")
			  Close()

		  End If
    End Sub

End Class
