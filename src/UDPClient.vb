' Keeps one UDP socket bound to a local port with broadcast enabled, plus a default remote IP and
' port for SendData. Connect starts a reader thread that blocks on Receive and raises DataReceived
' per datagram. m_bIsOpen stops a second Connect and makes SendData return 1 while closed. When
' Receive throws, including after Disconnect closes the socket, the reader clears the flag, raises
' UDPClose and exits. Results are Byte status codes, where 0 means success.
Option Strict Off
Option Explicit On

Imports System.Net.Sockets
Imports System
Imports System.Text
Imports System.Net
Imports System.Threading

'DllUdpClient
''' <summary>
''' UDP client that sends text to a default or per-call endpoint and raises DataReceived once per
''' datagram from a background thread.
''' </summary>
Public Class UDPClient

    Private Const strCTLVER As String = "VER 1.01"

    ''' <summary>
    ''' Set only after the reader thread has started; cleared by Disconnect or by the reader when
    ''' Receive fails.
    ''' </summary>
    Dim m_bIsOpen As Boolean
    Dim m_iMaxLonDatagrama As Integer

    Dim m_oSocket As Socket
    Dim m_sRemHost As String
    Dim m_iRemPort As Integer
    Dim m_oThread As Thread

    Delegate Sub DataReceivedEventHandler(ByVal sData As String)
    Public Event DataReceived As DataReceivedEventHandler

    Delegate Sub UDPCloseEventHandler()
    Public Event UDPClose As UDPCloseEventHandler

    Public Sub New()
        MyBase.New()
        m_bIsOpen = False
        ' With ReDim's inclusive bound, each receive buffer is 1051 bytes.
        m_iMaxLonDatagrama = 1050
    End Sub

    Public Function GetVersion() As String
        Return strCTLVER
    End Function

    ''' <summary>
    ''' Returns 251 if already open, 252 for an empty IP and 253 on failure. The IP is stored
    ''' unparsed, so a malformed one first fails in SendData as 255.
    ''' </summary>
    Public Function Connect(ByVal sRemIP As String, ByVal iRemPort As Integer, ByVal iLocalPort As Integer) As Byte
        If m_bIsOpen Then Return 251
        If sRemIP = "" Then Return 252
        Try
            m_sRemHost = sRemIP
            m_iRemPort = iRemPort
            m_oSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            ' IPAddress.Any accepts datagrams on every local interface at iLocalPort.
            m_oSocket.Bind(New IPEndPoint(IPAddress.Any, iLocalPort))
            ' Without this option, SendTo to a broadcast address is refused by the socket.
            m_oSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, True)
            m_oThread = New Thread(AddressOf LeerSocket)
            m_oThread.Start()
            m_bIsOpen = True
        Catch ex As Exception
            Return 253
        End Try
        Return 0
    End Function

    Public Function Disconnect() As Byte
        Try
            If m_oThread IsNot Nothing Then
                m_oThread.Abort()
                m_oThread = Nothing
            End If
            If m_oSocket IsNot Nothing Then
                m_oSocket.Close()
                m_oSocket = Nothing
            End If
        Catch ex As Exception
            m_bIsOpen = False
            ' Both exit paths clear the flag and wait 150 ms, so callers see the same state after
            ' success or failure.
            System.Threading.Thread.Sleep(150)
            Return 255
        End Try
        m_bIsOpen = False
        System.Threading.Thread.Sleep(150)
        Return 0
    End Function

    ''' <summary>
    ''' An empty host or a port of 0 falls back to the values given to Connect. For example,
    ''' SendData("x", "", 5000) sends to the stored IP on port 5000. A parse or send failure returns
    ''' 255.
    ''' </summary>
    Public Function SendData(ByVal Datos As String, Optional ByVal sRemHost As String = "", Optional ByVal iRemPort As Integer = 0) As Byte
        Dim bytData() As Byte
        Dim oRemEndPoint As IPEndPoint

        If m_bIsOpen = False Then Return 1

        Try
            If sRemHost = "" Then sRemHost = m_sRemHost
            If iRemPort = 0 Then iRemPort = m_iRemPort
            oRemEndPoint = New IPEndPoint(System.Net.IPAddress.Parse(sRemHost), iRemPort)
            bytData = System.Text.Encoding.Default.GetBytes(Datos)
            If m_oSocket IsNot Nothing Then
                m_oSocket.SendTo(bytData, bytData.Length(), SocketFlags.None, oRemEndPoint)
            End If
        Catch ex As Exception
            Return 255
        End Try
        Return 0
    End Function

    Public Function IsOpen() As Boolean
        Return m_bIsOpen
    End Function

    Private Sub LeerSocket()
        Dim iNumBytesRebut As Integer
        Dim bytDatosRecibidos() As Byte

        Do While (True)
            Try
                ReDim bytDatosRecibidos(m_iMaxLonDatagrama)
                ' Blocks for one datagram and returns its byte count, so only those bytes are
                ' decoded below; handlers run on this thread.
                iNumBytesRebut = m_oSocket.Receive(bytDatosRecibidos)
                RaiseEvent DataReceived(Encoding.Default.GetString(bytDatosRecibidos, 0, iNumBytesRebut))
            Catch ex As Exception
                ' Any receive failure, including the socket being closed by Disconnect, ends the
                ' thread permanently.
                m_bIsOpen = False
                RaiseEvent UDPClose()
                Exit Sub
            End Try
        Loop
    End Sub

End Class
