' Reads and writes settings in INI-style profile files through the kernel32 profile functions, and
' wraps the user32 ShowWindow call. Numbers and window placements are stored as text, so each
' typed reader fetches the raw string through the StringBuilder-based overload and then parses it.
' A window placement is one comma-separated value of state, left, top, width and height. The
' writer produces that same format, so the reader can read back what it wrote.
Imports System.Runtime.InteropServices
Imports System.Text

Public Module GenInterface
  Public Enum SW As Integer
    SHOWMAXIMIZED = 3
    RESTORE = 9
    HIDE = 0
  End Enum

  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
  Function GetPrivateProfileInt(lpAppName As String, lpKeyName As String, nDefault As Integer, lpFileName As String) As Integer
  End Function

  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, EntryPoint:="GetPrivateProfileString")>
  Private Function GetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer
  End Function
  ''' <summary>
  ''' The default is passed as text so that a missing key still yields something to parse. Anything
  ''' from the first ';' on is treated as a comment and cut, so "2.5 ; note" becomes "2.5 ", which
  ''' parses to 2.5 because NumberStyles.Float allows trailing white space. Text that still fails to
  ''' parse, such as an empty value, returns dDefault.
  ''' </summary>
  Public Function GetPrivateProfileDouble(lpAppName As String, lpKeyName As String, dDefault As Double, lpFileName As String) As Double
    Dim strValue = String.Empty
    GetPrivateProfileString(lpAppName, lpKeyName, dDefault.ToString, strValue, lpFileName)
    Dim nComment = strValue.IndexOf(";")
    ' Comment found
    If nComment >= 0 Then strValue = strValue.Remove(nComment)
    Dim dValue As Double
    If Not Double.TryParse(strValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dValue) Then dValue = dDefault
    Return dValue
  End Function
  ''' <summary>
  ''' The native call copies at most 1023 characters plus the terminating null into the
  ''' 1024-character buffer, so longer values come back truncated. The return value is the count of
  ''' characters copied, excluding that null.
  ''' </summary>
  Public Function GetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, ByRef lpString As String, lpFileName As String) As Integer
    Dim sb As New StringBuilder(1024)
    Dim Size As Integer = GetPrivateProfileString(lpAppName, lpKeyName, lpDefault, sb, sb.Capacity, lpFileName)
    lpString = sb.ToString()
    Return Size
  End Function


  <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
  Public Function WritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Boolean
  End Function
  ''' <summary>
  ''' Expects "state,left,top,width,height", for example "3,10,20,800,600", which returns True. With
  ''' fewer than five fields the result is False and the ByRef outputs are left unchanged. Fields
  ''' after the fifth are ignored. A field that does not parse gets its fallback and makes the
  ''' result False, while the other fields are still parsed: "3,x,20,800,600" sets nLeft to 0 and
  ''' returns False.
  ''' </summary>
  Public Function GetPrivateProfileWinPos(lpAppName As String, lpKeyName As String, ByRef nFlag As Integer, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer, lpFileName As String) As Boolean
    Dim strValue = String.Empty
    GetPrivateProfileString(lpAppName, lpKeyName, "", strValue, lpFileName)
    Dim sa = strValue.Split(",".ToCharArray)
    If sa.Count >= 5 Then
      Dim bAllOK As Boolean = True
      ' WindowState
      If Not Int32.TryParse(sa(0), nFlag) Then
        nFlag = SW.HIDE
        bAllOK = False
      End If
      ' Left
      If Not Int32.TryParse(sa(1), nLeft) Then
        nLeft = 0
        bAllOK = False
      End If
      ' Top
      If Not Int32.TryParse(sa(2), nTop) Then
        nTop = 0
        bAllOK = False
      End If
      ' Width
      If Not Int32.TryParse(sa(3), nWidth) Then
        nWidth = 1024
        bAllOK = False
      End If
      ' Height
      If Not Int32.TryParse(sa(4), nHeight) Then
        nHeight = 768
        bAllOK = False
      End If
      Return bAllOK
    End If
    Return False
  End Function
  Public Function WritePrivateProfileWinPos(lpAppName As String, lpKeyName As String, nFlag As Integer, nLeft As Integer, nTop As Integer, nWidth As Integer, nHeight As Integer, lpFileName As String) As Boolean
    ' Writes the same five-field order that GetPrivateProfileWinPos parses.
    Dim strValue As String = nFlag.ToString + "," + nLeft.ToString + "," + nTop.ToString + "," + nWidth.ToString + "," + nHeight.ToString
    Return WritePrivateProfileString(lpAppName, lpKeyName, strValue, lpFileName)
  End Function


  <DllImport("user32.dll")>
  Public Function ShowWindow(ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Boolean
  End Function

End Module
