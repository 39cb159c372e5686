''' <summary>
''' Keeps a single profile file path, set through SetIniFile, and forwards each Main* call to
''' GenInterface with that path. Every read and write therefore goes to whichever file was stored
''' last. The language lookup builds on the string reader by using a numeric key and splitting its
''' value into a name and a file path.
''' </summary>
Public Module IniFile
  ''' <summary>
  ''' Changing the path redirects all later Main* reads and writes; values already read are not
  ''' refreshed.
  ''' </summary>
  Friend Sub SetIniFile(sPath)
    m_sPath = sPath
  End Sub
  Private m_sPath As String
  Public ReadOnly Property sPath As String
    Get
      Return m_sPath
    End Get
  End Property

  Public Function GetMainPrivateProfileInt(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal nDefault As Integer) As Integer
    Return GenInterface.GetPrivateProfileInt(lpAppName, lpKeyName, nDefault, m_sPath)
  End Function
  Public Function GetMainPrivateProfileDouble(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal dDefault As Double) As Double
    Return GenInterface.GetPrivateProfileDouble(lpAppName, lpKeyName, dDefault, m_sPath)
  End Function
  Public Function GetMainPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByRef lpString As String) As Integer
    Return GenInterface.GetPrivateProfileString(lpAppName, lpKeyName, lpDefault, lpString, m_sPath)
  End Function
  Public Function GetMainPrivateProfileWinPos(ByVal lpAppName As String, ByVal lpKeyName As String, ByRef nFlag As Integer, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer) As Boolean
    Return GenInterface.GetPrivateProfileWinPos(lpAppName, lpKeyName, nFlag, nLeft, nTop, nWidth, nHeight, m_sPath)
  End Function
  ''' <summary>
  ''' lpString is only read. Passing Nothing removes the key from the section.
  ''' </summary>
  Public Function WriteMainPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByRef lpString As String) As Boolean
    Return GenInterface.WritePrivateProfileString(lpAppName, lpKeyName, lpString, m_sPath)
  End Function
  ''' <summary>
  ''' The ByRef integers are only read here and are handed on unchanged to the writer.
  ''' </summary>
  Public Function WriteMainPrivateProfileWinPos(ByVal lpAppName As String, ByVal lpKeyName As String, ByRef nFlag As Integer, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer) As Boolean
    Return GenInterface.WritePrivateProfileWinPos(lpAppName, lpKeyName, nFlag, nLeft, nTop, nWidth, nHeight, m_sPath)
  End Function
  ''' <summary>
  ''' Key nIndex ("1", "2", ...) of the section holds "Name,File". Nothing when the key is missing.
  ''' </summary>
  Public Function GetMainPrivateProfileLanguage(ByVal lpAppName As String, ByVal nIndex As Integer) As Language
    Dim sValue As String = ""
    ' The default is "", so a key that is present but empty also returns 0 and yields Nothing.
    If GetMainPrivateProfileString(lpAppName, nIndex.ToString(), "", sValue) = 0 Then Return Nothing
    ' "English, en.lng" gives Name "English" and FilePath "en.lng". "English" alone gives FilePath
    ' "". Fields after the second are ignored.
    Dim sa = sValue.Split(","c)
    Return New Language With {.Name = sa(0).Trim(), .FilePath = If(sa.Length > 1, sa(1).Trim(), "")}
  End Function

End Module

''' <summary>
''' Holds one entry as split and trimmed by GetMainPrivateProfileLanguage.
''' </summary>
Public Class Language
  Public Property Name As String
  Public Property FilePath As String
End Class
