Imports System.Runtime.InteropServices

''' <summary>
''' Every call goes to OblanorBasisR32.dll with strings marshalled as UTF-16, and
''' SuppressUnmanagedCodeSecurity skips the runtime security stack walk on each call. ByRef integers
''' map to the native int* out parameters.
''' </summary>
Public Module OblanorInterface
    '-------------------------------VISUAL BASIC----------------------------------
#Region " Referenze DllImport:"
    '------------------------------
    ' API to managed the messages
    '------------------------------
    'Funzione per caricare il file dei messaggi
    ' bool OblanorLoadMessages( const TCHAR* sMsgFilePath);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorLoadMessages(sMsgFilePath As String) As Boolean
    End Function

    '------------------------------------
    ' API to managed security system
    '------------------------------------
    'Funzione per inizializzare la chiave lettura
    ' bool OblanorSetKey( const TCHAR* sKey);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorSetKey(sKey As String) As Boolean
    End Function
    'Funzione per ricavare il livello associato a uun dato prodotto/versione
    ' bool OblanorGetKeyLevel( int nProd, int nVer, int nLev, int* pLev);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorGetKeyLevel(nProd As Integer, nVer As Integer, nLev As Integer, ByRef nKLev As Integer) As Boolean
    End Function
    'Funzione per ricavare le opzioni associate a un dato prodotto/versione/livello
    ' bool OblanorGetKeyOptions( int nProd, int nVer, int nLev,int* pOpt1, int* pOpt2);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorGetKeyOptions(nProd As Integer, nVer As Integer, nLev As Integer, ByRef nOpt1 As UInt32, ByRef nOpt2 As UInt32) As Boolean
    End Function

    'Funzione per ricavare il numero di giorni alla scadenza corrente
    ' bool OblanorGetKeyLeftDays( int* pLeftDays);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorGetKeyLeftDays(ByRef nLeftDays As Integer) As Boolean
    End Function
    'Funzione per ricavare il numero di giorni alla scadenza dell'assistenza
    ' bool OblanorGetKeyAssLeftDays( int* pAssLeftDays);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorGetKeyAssLeftDays(ByRef nAssLeftDays As Integer) As Boolean
    End Function
    'Funzione per ricavare il numero di giorni alla scadenza delle opzioni
    ' bool OblanorGetKeyOptLeftDays( int* pOptLeftDays);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorGetKeyOptLeftDays(ByRef nOptLeftDays As Integer) As Boolean
    End Function

    '--------------------------------
    ' Functions SYSTEM
    '--------------------------------
    'Funzione per liberare memoria allocata da libreria unmanaged di IT+
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorFreeMemory(sB As IntPtr) As Boolean
    End Function
    'Funzione per estrarre un messaggio restituito come stringa Unicode
    ' string OblanorMsg( int nId);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode,
        EntryPoint:="OblanorGetMsg")>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Private Function OblanorGetMsg_32(nId As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Reads the native message for nId as a UTF-16 string; the pointer is owned by the library.
    ''' </summary>
    Public Function OblanorMsg(nId As Integer) As String
        Dim pstr As IntPtr = OblanorGetMsg_32(nId)
        ' A null pointer from the library gives Nothing here, not an empty string.
        Dim str As String = Marshal.PtrToStringUni(pstr)
        Return str
    End Function

    'Funzione per restituire una stringa UTF8 in formato Unicode
    ' bool OblanorGetStringUtf8FromIni( LPCTSTR sSec, LPCTSTR sKey, LPCTSTR sDef, char** pVal, LPCTSTR sIniFile);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode,
        EntryPoint:="OblanorGetStringUtf8FromIni")>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Private Function OblanorGetStringUtf8FromIni_32(sSec As String, sKey As String, sDef As String, ByRef sVal As IntPtr, sIniFile As String) As Boolean
    End Function
    ''' <summary>
    ''' Wraps the native call so callers get a managed String, and sVal is always assigned whether
    ''' the call succeeds or fails.
    ''' </summary>
    Public Function OblanorGetStringUtf8FromIni(sSec As String, sKey As String, sDef As String, ByRef sVal As String, sIniFile As String) As Boolean
        ' Starts as IntPtr.Zero and is filled by the library through the char** out argument.
        Dim pstr As IntPtr
        Dim bOk As Boolean = OblanorGetStringUtf8FromIni_32(sSec, sKey, sDef, pstr, sIniFile)
        If (bOk) Then
            ' The text must be copied into a managed string before the buffer is released, because
            ' OblanorFreeMemory frees the memory it is read from.
            sVal = Marshal.PtrToStringUni(pstr)
            ' The buffer was allocated by the library, so it is released through the library's own
            ' free function.
            OblanorFreeMemory(pstr)
        Else
            ' On failure callers get an empty string rather than Nothing, so sVal can be used
            ' without a null check.
            sVal = String.Empty
        End If
        ' The result is the library's success flag, unchanged.
        Return bOk
    End Function
    'Funzione per scrivere una stringa UTF8
    'bool OblanorWriteStringUtf8toIni( const TCHAR* sSec, const TCHAR* sKey, const TCHAR* sVal, const TCHAR* sIniFile);
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode,
        EntryPoint:="OblanorWriteStringUtf8ToIni")>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorWriteStringUtf8toIni(sSec As String, sKey As String, sVal As String, sIniFile As String) As Boolean
    End Function

    '--------------------------------
    ' Logger functions
    '--------------------------------
    'Funzione per inizializzare il logger
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Public Function OblanorInitLogger(nDebug As Integer, sLogFilePath As String) As Boolean
    End Function
    'Funzione per scrivere nel logger
    <DllImport("OblanorBasisR32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode)>
    <System.Security.SuppressUnmanagedCodeSecurity()>
    Private Function OblanorOutLog(sMsg As String, nDebugLevel As Integer) As Boolean
    End Function
#End Region

#Region " Dll costanti nel compilatore"
    '------------------------------------------------------------------------------------------------------------------------
    'Create reference to the monted dll and entry
    '------------------------------------------------------------------------------------------------------------------------
    Private Const OblanorIntDll32 As String = "OblanorBasisR32.dll"
#End Region

End Module
