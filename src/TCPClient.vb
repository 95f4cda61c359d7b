' Wraps a TcpClient for text traffic. Connect parses the IP, connects, keeps the network stream
' and starts a reader thread. That thread raises DataReceived for each read, decoded with the
' system default code page. When the peer closes or a read fails, the thread closes the stream and
' raises TCPClose, raising TCPError first unless Disconnect set m_bSalir. SendData writes to the
' same shared stream and returns 1 before a successful Connect. Every public operation reports a
' Byte status, where 0 means success.
Option Strict Off
Option Explicit On
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class TCPClient

    Private Const strCTLVER As String = "VER 1.00"

    Dim m_iMaxLonDatagrama As Integer
    Dim m_oSocket As System.Net.Sockets.TcpClient
    Dim m_oThread As Thread
    Dim m_oStream As NetworkStream
    Dim m_bSalir As Boolean

    Delegate Sub DataReceivedEventHandler(ByVal sData As String)
    Public Event DataReceived As DataReceivedEventHandler

    Delegate Sub TCPCloseEventHandler()
    Public Event TCPClose As TCPCloseEventHandler

    Delegate Sub TCPErrorEventHandler(ByVal Number As Integer, ByVal Description As String)
    Public Event TCPError As TCPErrorEventHandler

    Public Sub New()
        MyBase.New()

        ' ReDim takes an inclusive upper bound, so each read buffer holds 11001 bytes.
        m_iMaxLonDatagrama = 11000
        m_bSalir = False
    End Sub

    Public Function GetVersion() As String
        Return strCTLVER
    End Function

    ''' <summary>
    ''' Returns 252 for an empty IP and 253 if parsing, connecting or starting the thread throws.
    ''' </summary>
    Public Function Connect(ByVal sRemIP As String, ByVal iRemPort As Integer, ByVal iLocalPort As Integer) As Byte
        Dim ipServer As IPAddress
        Try
            ' Cleared on every connect, so read failures on a new connection are reported again
            ' after an earlier Disconnect.
            m_bSalir = False
            If sRemIP = "" Then Return 252
            ipServer = IPAddress.Parse(sRemIP)
            m_oSocket = New System.Net.Sockets.TcpClient
            m_oSocket.Connect(ipServer, iRemPort)
            m_oStream = m_oSocket.GetStream
            m_oThread = New Thread(AddressOf LeerSocket)
            m_oThread.Start()
        Catch ex As Exception
            Return 253
        End Try
        Return 0
    End Function

    Public Function Disconnect() As Byte
        ' Set before the stream is closed, so the reader's resulting exception is not reported as
        ' TCPError.
        m_bSalir = True
        Try
            If m_oThread IsNot Nothing Then
                m_oThread.Abort()
                m_oThread = Nothing
            End If
            If m_oStream IsNot Nothing Then
                m_oStream.Close()
                m_oStream = Nothing
            End If
            ' If Connect never created a socket, this throws, and the method returns 255.
            m_oSocket.Close()
        Catch ex As Exception
            Return 255
        End Try
        Return 0
    End Function

    Public Function SendData(ByVal Datos As String) As Byte
        Dim bytDatos() As Byte
        Try
            If m_oStream Is Nothing Then
                Return 1
            End If
            ' Uses the same default encoding the reader uses to decode.
            bytDatos = System.Text.Encoding.Default.GetBytes(Datos)
            m_oStream.Write(bytDatos, 0, bytDatos.Length)
        Catch ex As Exception
            Return 255
        End Try
        Return 0
    End Function

    Public Function IsOpen() As Boolean
        Try
            ' Connected reflects the last socket operation; when no socket exists, the exception
            ' path returns False.
            Return m_oSocket.Connected()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub LeerSocket()
        Dim bytDatosRecibidos() As Byte
        Dim iNumBytesRebut As Integer

        Do While (True)
            Try
                ReDim bytDatosRecibidos(m_iMaxLonDatagrama)
                ' Blocks until data arrives; a return of 0 means the peer closed the connection,
                ' which ends the loop.
                iNumBytesRebut = m_oStream.Read(bytDatosRecibidos, 0, bytDatosRecibidos.Length)
                If iNumBytesRebut = 0 Then Exit Do
                If iNumBytesRebut > 0 Then
                    ' Decodes the whole buffer, then keeps the first iNumBytesRebut characters;
                    ' for example, a 5-byte read yields the first 5 characters. Handlers run on
                    ' the reader thread.
                    RaiseEvent DataReceived(Mid$(System.Text.Encoding.Default.GetString(bytDatosRecibidos), 1, iNumBytesRebut))
                End If
                System.Threading.Thread.Sleep(10)
            Catch ex As Exception
                If Not m_bSalir Then
                    RaiseEvent TCPError(1, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
                End If
                Exit Do
            End Try
        Loop

        ' Wrapped because Disconnect may already have closed the stream and set it to Nothing.
        Try
            m_oStream.Close()
            m_oStream = Nothing
        Catch ex As Exception
        End Try
        ' Reached after a remote close or a read failure, on the reader thread.
        RaiseEvent TCPClose()
    End Sub

End Class
