' Declares platform-invoke entry points into one native library for key checks, message lookup,
' logging and INI string access. Every string argument is marshalled as UTF-16, and results come
' back as Boolean success flags with values returned through ByRef parameters. Two managed
' wrappers turn native string pointers into .NET strings. The INI reader copies the returned
' buffer and then hands it back to OblanorFreeMemory. The message reader only copies the text.
Imports System.Runtime.InteropServices
Imports System.Security

Public Module OblanorInterface
    Private Const OblanorIntDll32 As String = "OblanorBasisD32.dll"

    ''' <summary>
    ''' SuppressUnmanagedCodeSecurity skips the runtime's caller-permission stack walk on each call,
    ''' and the same attribute recurs on every declaration here.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorSetKey")>
    Public Function OblanorSetKey(ByVal sKey As String) As Boolean
    End Function

    ''' <summary>
    ''' The Boolean return marshals by default as a 4-byte Win32 BOOL, where any nonzero value reads
    ''' as True, and the key level is written into nKLev.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetKeyLevel")>
    Public Function OblanorGetKeyLevel(ByVal nProd As Int32, ByVal nVer As Int32, ByVal nLev As Int32, ByRef nKLev As Int32) As Boolean
    End Function
    ''' <summary>
    ''' Fills two unsigned 32-bit option words through the ByRef parameters.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetKeyOptions")>
    Public Function OblanorGetKeyOptions(ByVal nProd As Int32, ByVal nVer As Int32, ByVal nLev As Int32, ByRef nOpt1 As UInt32, ByRef nOpt2 As UInt32) As Boolean
    End Function
    ''' <summary>
    ''' Each of these three day-count queries writes its count into the ByRef argument and reports
    ''' success through the return value.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetKeyLeftDays")>
    Public Function OblanorGetKeyLeftDays(ByRef nLeftDays As Int32) As Boolean
    End Function
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetKeyAssLeftDays")>
    Public Function OblanorGetKeyAssLeftDays(ByRef nAssLeftDays As Int32) As Boolean
    End Function
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetKeyOptLeftDays")>
    Public Function OblanorGetKeyOptLeftDays(ByRef nOptLeftDays As Int32) As Boolean
    End Function


    ''' <summary>
    ''' Releases memory the library handed back, such as the value buffer from
    ''' OblanorGetStringUtf8FromIni_32.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorFreeMemory")>
    Public Function OblanorFreeMemory(ByVal sB As IntPtr) As Boolean
    End Function
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorLoadMessages")>
    Public Function OblanorLoadMessages(ByVal sMsgFilePath As String) As Boolean
    End Function
    ''' <summary>
    ''' Declared as IntPtr so the marshaller takes no ownership of the native text, because a String
    ''' return type would make it free the buffer itself.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetMsg")>
    Private Function OblanorGetMsg_32(ByVal nId As Int32) As IntPtr
    End Function

    ''' <summary>
    ''' Copies UTF-16 characters up to the null terminator without freeing the pointer. A zero
    ''' pointer yields Nothing.
    ''' </summary>
    Public Function OblanorMsg(ByVal nId As Int32) As String
        Return Marshal.PtrToStringUni(OblanorGetMsg_32(nId))
    End Function


    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorInitLogger")>
    Public Function OblanorInitLogger(ByVal nDebug As Int32, ByVal sLogFilePath As String) As Boolean
    End Function

    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorOutLog")>
    Private Function OblanorOutLog(ByVal sMsg As String, ByVal nDebugLevel As Int32) As Boolean
    End Function


    ''' <summary>
    ''' sVal receives the address of a buffer allocated by the library, which the caller must
    ''' release through OblanorFreeMemory.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorGetStringUtf8FromIni")>
    Private Function OblanorGetStringUtf8FromIni_32(ByVal sSec As String, ByVal sKey As String, ByVal sDef As String, ByRef sVal As IntPtr, ByVal sIniFile As String) As Boolean
    End Function
    ''' <summary>
    ''' On success the value is decoded with PtrToStringUni, so it is read as UTF-16 text. On
    ''' failure sVal is set to String.Empty rather than to sDef.
    ''' </summary>
    Public Function OblanorGetStringUtf8FromIni(ByVal sSec As String, ByVal sKey As String, ByVal sDef As String, ByRef sVal As String, ByVal sIniFile As String) As Boolean
        Dim pzVal As IntPtr
        Dim ris As Boolean = OblanorGetStringUtf8FromIni_32(sSec, sKey, sDef, pzVal, sIniFile)
        If ris Then
            ' The copy must come before the free, or it would read released memory.
            sVal = Marshal.PtrToStringUni(pzVal)
            ' The Boolean result of the free is ignored.
            OblanorFreeMemory(pzVal)
        Else
            sVal = String.Empty
        End If
        Return ris
    End Function

    ''' <summary>
    ''' All four strings reach the library as UTF-16 pointers, and only the success flag comes back.
    ''' </summary>
    <SuppressUnmanagedCodeSecurity()>
    <DllImport(OblanorIntDll32, CharSet:=CharSet.Unicode, EntryPoint:="OblanorWriteStringUtf8ToIni")>
    Public Function OblanorWriteStringUtf8toIni(ByVal sSec As String, ByVal sKey As String, ByVal sVal As String, ByVal sIniFile As String) As Boolean
    End Function

End Module
