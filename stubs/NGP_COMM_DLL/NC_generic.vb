' Stand-in for NGP_COMM_DLL, the NC communication library (a device, not to be had here); see
' README. Simulated, a machine keeps its variables in memory and its files in the folder named by
' its [NC] MachineN entry. Not simulated there is no NC to reach, and connecting fails.
Imports System.IO

Namespace NC

    Public Class NC_generic

        Private m_sFolder As String
        Private m_bConnected As Boolean
        Private m_ShortVars As New Dictionary(Of Integer, Short)
        Private m_DoubleVars As New Dictionary(Of Integer, Double)
        Private m_sErrMsg As String = ""

        Public ReadOnly Property ErrMsg As String
            Get
                Return m_sErrMsg
            End Get
        End Property

        Public Function Connect(sMachine As String, bSimulate As Boolean) As Boolean
            If Not bSimulate Then
                m_sErrMsg = "No NC reachable at " & sMachine
                Return False
            End If
            m_sFolder = sMachine
            m_bConnected = True
            Return True
        End Function

        Public Sub Disconnect()
            m_bConnected = False
        End Sub

        Private Function CheckConnected() As Boolean
            If Not m_bConnected Then m_sErrMsg = "Not connected"
            Return m_bConnected
        End Function

        Public Function ReadShortVar(nVar As Integer, ByRef nValue As Short, nChannel As Integer) As Boolean
            If Not CheckConnected() Then Return False
            m_ShortVars.TryGetValue(nVar, nValue)
            Return True
        End Function

        Public Function WriteShortVar(nVar As Integer, nValue As Short, nChannel As Integer) As Boolean
            If Not CheckConnected() Then Return False
            m_ShortVars(nVar) = nValue
            Return True
        End Function

        Public Function ReadDoubleVar(nVar As Integer, ByRef dValue As Double, nChannel As Integer) As Boolean
            If Not CheckConnected() Then Return False
            m_DoubleVars.TryGetValue(nVar, dValue)
            Return True
        End Function

        Public Function WriteDoubleVar(nVar As Integer, dValue As Double, nChannel As Integer) As Boolean
            If Not CheckConnected() Then Return False
            m_DoubleVars(nVar) = dValue
            Return True
        End Function

        ''' <summary>
        ''' A bit var is bit nBit (0 to 15) of short var nVar.
        ''' </summary>
        Public Function ReadBitVar(nVar As Integer, nBit As Integer, ByRef bValue As Boolean, nChannel As Integer) As Boolean
            Dim nValue As Short = 0
            If Not ReadShortVar(nVar, nValue, nChannel) Then Return False
            bValue = ((nValue >> nBit) And 1) = 1
            Return True
        End Function

        Public Function WriteBitVar(nVar As Integer, nBit As Integer, bValue As Boolean, nChannel As Integer) As Boolean
            Dim nValue As Short = 0
            If Not ReadShortVar(nVar, nValue, nChannel) Then Return False
            Dim nMask As Integer = 1 << nBit
            Dim nNewValue As Integer = If(bValue, nValue Or nMask, nValue And Not nMask)
            ' Keeps the low 16 bits, so bit 15 gives a negative Short.
            Return WriteShortVar(nVar, CShort((nNewValue << 16) >> 16), nChannel)
        End Function

        Public Function CopyFileToNc(sPathLocal As String, sPathNc As String) As Boolean
            If Not CheckConnected() Then Return False
            Try
                File.Copy(sPathLocal, m_sFolder & "\" & sPathNc, True)
                Return True
            Catch ex As Exception
                m_sErrMsg = ex.Message
                Return False
            End Try
        End Function

    End Class

End Namespace
