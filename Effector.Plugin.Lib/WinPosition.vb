Public Module WinPosition
  ''' <summary>
  ''' True means a complete entry was read. ToWindow may still ignore it if the position is
  ''' off-screen.
  ''' </summary>
  Public Function WinPosFromIniToWindow(ByVal sSection As String, ByVal sKey As String, ByVal Window As Windows.Window) As Boolean
    Dim WinPos As New WinPos
    ' Any bad field makes FromIni fail, so a partly valid entry changes nothing.
    If Not WinPos.FromIni(sSection, sKey) Then Return False
    WinPos.ToWindow(Window)
    Return True
  End Function
  Public Function WinPosFromIniToWindow(ByVal sSection As String, ByVal sKey As String, ByVal Window As Windows.Window, lpFileName As String) As Boolean
    Dim WinPos As New WinPos
    If Not WinPos.FromIni(sSection, sKey, lpFileName) Then Return False
    WinPos.ToWindow(Window)
    Return True
  End Function
  Public Function WinPosFromWindowToIni(ByVal Window As Windows.Window, ByVal sSection As String, ByVal sKey As String) As Boolean
    Dim WinPos As New WinPos
    WinPos.FromWindow(Window)
    Return WinPos.ToIni(sSection, sKey)
  End Function
  Public Function WinPosFromWindowToIni(ByVal Window As Windows.Window, ByVal sSection As String, ByVal sKey As String, lpFileName As String) As Boolean
    Dim WinPos As New WinPos
    WinPos.FromWindow(Window)
    Return WinPos.ToIni(sSection, sKey, lpFileName)
  End Function
  Public Class WinPos
    Public nFlag, nLeft, nTop, nWidth, nHeight As Integer
    Public Sub ToWindow(ByVal Window As Windows.Window)
      Dim OnPoint = New Drawing.Point(nLeft, nTop)
      ' FromPoint falls back to the nearest screen, so the Contains test is what rejects an
      ' off-screen top-left corner.
      Dim Scr As System.Windows.Forms.Screen = System.Windows.Forms.Screen.FromPoint(OnPoint)
      If Not Scr.Bounds.Contains(OnPoint) Then Return
      ' Without Manual, a centred startup location would override Top and Left when the window is
      ' shown.
      Window.WindowStartupLocation = Windows.WindowStartupLocation.Manual
      Window.Top = nTop
      Window.Left = nLeft
      Window.Height = nHeight
      Window.Width = nWidth
      ' Only flag 1 restores as maximized; any other value gives a normal window.
      Window.WindowState = If(nFlag = 1, Windows.WindowState.Maximized, Windows.WindowState.Normal)
    End Sub
    Public Sub FromWindow(ByVal Window As Windows.Window)
      ' These Doubles are rounded to Integer, so 100.6 becomes 101. An unset Top or Left (NaN)
      ' throws.
      nTop = Window.Top
      nLeft = Window.Left
      nHeight = Window.Height
      nWidth = Window.Width
      nFlag = If(Window.WindowState = Windows.WindowState.Maximized, 1, 0)
      ' A maximized window's Width and Height are the screen's size. RestoreBounds keeps the
      ' normal size to return to after un-maximizing. Top and Left are still taken directly.
      If Window.WindowState = Windows.WindowState.Maximized Then
        nHeight = Window.RestoreBounds.Height
        nWidth = Window.RestoreBounds.Width
      End If
    End Sub
    Public Function FromIni(ByVal sSection As String, ByVal sKey As String) As Boolean
      Return GetMainPrivateProfileWinPos(sSection, sKey, nFlag, nLeft, nTop, nWidth, nHeight)
    End Function
    Public Function FromIni(ByVal sSection As String, ByVal sKey As String, lpFileName As String) As Boolean
      Return GenInterface.GetPrivateProfileWinPos(sSection, sKey, nFlag, nLeft, nTop, nWidth, nHeight, lpFileName)
    End Function
    Public Function ToIni(ByVal sSection As String, ByVal sKey As String) As Boolean
      Return WriteMainPrivateProfileWinPos(sSection, sKey, nFlag, nLeft, nTop, nWidth, nHeight)
    End Function
    Public Function ToIni(ByVal sSection As String, ByVal sKey As String, lpFileName As String) As Boolean
      Return GenInterface.WritePrivateProfileWinPos(sSection, sKey, nFlag, nLeft, nTop, nWidth, nHeight, lpFileName)
    End Function
  End Class

End Module
