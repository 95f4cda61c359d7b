Public Class ServerTCP
  Private Const strCTLVER As String = "VER 1.10"
  Private Const KSPSVR_RECEIVETOUT As Integer = 60000
  Private m_iReceiveTOut As Integer

  Dim m_oServerTCP As System.Net.Sockets.TcpListener
  Private m_oThread As System.Threading.Thread

  Private Structure ListClientTCP
    Dim bOcupat As Boolean
    Dim uiTimeOut As Integer
    Dim sDataReb As String
  End Structure

  Private m_bServerRun As Boolean
  Private m_bServerExit As Boolean

  Private m_iMaxLonDatagrama As Integer

  Const MAX_LIST_NODE As Byte = 250
  Dim m_oClientTCP(MAX_LIST_NODE) As System.Net.Sockets.TcpClient
  Dim m_sClientTCP(MAX_LIST_NODE) As System.Net.Sockets.NetworkStream
  Dim m_lClientTCP(MAX_LIST_NODE) As ListClientTCP
  Dim m_tClientTCP(MAX_LIST_NODE) As System.Threading.Thread

  Public Event ServerError(ByVal Number As Integer, ByVal Description As String)
  Public Event Closed()
  Public Event NodeConnected(ByVal Index As Integer)
  Public Event NodeDataArrival(ByVal Index As Integer, ByVal Data As String)
  Public Event NodeDisconnected(ByVal Index As Integer)
  Public Event NodeError(ByVal Index As Integer, ByVal Number As Integer, ByVal Description As String)

  Public Sub New()
    m_iReceiveTOut = KSPSVR_RECEIVETOUT
    '6/Abril/06
    m_iMaxLonDatagrama = 1100
    m_bServerRun = False
    m_bServerExit = False
  End Sub

  Public Function GetVersion() As String
    GetVersion = strCTLVER
  End Function

  Public Function SetConfigOCX(ByVal sParam As String, ByVal iValue As Integer) As Byte
    SetConfigOCX = 0
    Select Case sParam
      Case "KSPTCP_RECEIVE_TOUT"
        ' The new timeout only applies to clients accepted after this call.
        m_iReceiveTOut = iValue
      Case Else
        SetConfigOCX = 6 'Numero de parametro incorrecto
    End Select
  End Function

  Public Function Connect(ByVal iLocalPort As Integer) As Byte
    ' One listener per instance. Connect returns 1 while the server runs.
    If m_bServerRun Then 'Si ya está funcionando Servidor no se puede conectar otro socket
      Connect = 1
      Exit Function
    End If
    m_bServerRun = True
    m_bServerExit = False
    Try
      m_oServerTCP = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, iLocalPort)
      m_oServerTCP.Start()
      m_oThread = New Threading.Thread(AddressOf ReadRequests)
      m_oThread.Start()
      Connect = 0
    Catch ex As System.Exception
      RaiseEvent ServerError(1, ex.Message)
      Connect = 255
      Exit Function
    End Try
  End Function

  Public Function Disconnect() As Byte
    Disconnect = 0
    If Not m_oServerTCP Is Nothing Then
      m_oServerTCP.Stop()
      m_oServerTCP = Nothing
      m_bServerRun = False
      Disconnect = 1
    End If
    If Not m_oThread Is Nothing Then
      m_oThread.Abort()
      m_oThread = Nothing
    End If
    Dim i As Integer
    ' Covers every slot, including the unused slot 0.
    For i = 0 To MAX_LIST_NODE
      Call Client_Disconnect(i)
    Next
    'Si Disconnected y n ose ha efectuado el Close() lo ejecuto
    If Disconnect = 1 Then
      RaiseEvent Closed()
    End If
  End Function

  Public Function IsReady() As Boolean
    IsReady = m_bServerRun
  End Function

  Public Function SendData(ByVal Index As Integer, ByVal Data As String) As Byte
    Dim byData() As Byte
    On Error GoTo SendData_Error
    byData = System.Text.Encoding.Default.GetBytes(Data)
    ' An empty slot sends nothing but still returns 0. An index outside 0 to 250 returns 255.
    If Not m_sClientTCP(Index) Is Nothing Then
      m_sClientTCP(Index).Write(byData, 0, byData.Length)
    End If
    SendData = 0
    Exit Function
SendData_Error:
    SendData = 255
  End Function

#Region "PRIVADO"

  Private Sub ReadRequests()
    Do While Not m_bServerExit
      Try
        If m_oServerTCP Is Nothing Then Exit Do
        'Busco si algun Client ha empezado una conexio
        If m_oServerTCP.Pending() Then
          Call Client_Connect()
        End If
        'Pausa
        System.Threading.Thread.Sleep(10)
      Catch ex As System.Exception
        Exit Do
      End Try
    Loop
    RaiseEvent Closed()
  End Sub

  'PRIVADO
  Private Sub Client_Connect()
    Dim i As Integer
    ' Slot 0 is never handed out, so client indices run from 1 to 250. When every slot is busy,
    ' the connection stays pending and is retried on the next poll.
    For i = 1 To MAX_LIST_NODE
      If m_lClientTCP(i).bOcupat = False Then
        ' Clears whatever the previous client left in this slot before reuse.
        Call Client_Disconnect(i)
        m_lClientTCP(i).bOcupat = True
        ' This accept does not wait, because Pending already reported a queued connection.
        m_oClientTCP(i) = m_oServerTCP.AcceptTcpClient()
        ' A client silent for longer than m_iReceiveTOut milliseconds (default 60000, one
        ' minute) makes Read throw, which ends its reader and frees the slot.
        m_oClientTCP(i).ReceiveTimeout = m_iReceiveTOut
        m_sClientTCP(i) = m_oClientTCP(i).GetStream()

        m_tClientTCP(i) = New System.Threading.Thread(AddressOf Client_Read)
        m_tClientTCP(i).Start(i)
        Exit For
      End If
    Next i
  End Sub

  Public Sub Client_Disconnect(ByVal Index As Integer)
    If Not m_tClientTCP(Index) Is Nothing Then
      m_tClientTCP(Index).Abort()
      m_tClientTCP(Index) = Nothing
    End If

    If Not m_sClientTCP(Index) Is Nothing Then
      m_sClientTCP(Index).Close()
      m_sClientTCP(Index) = Nothing
    End If

    If Not m_oClientTCP(Index) Is Nothing Then
      m_oClientTCP(Index).Close()
      m_oClientTCP(Index) = Nothing
    End If

    m_lClientTCP(Index).bOcupat = False
  End Sub

  'Llegeix un datagrama quan arriba
  Private Sub Client_Read(ByVal Index As Object)
    Dim byData() As Byte, iLen As Integer

    ' Node events are raised on the per-client thread.
    RaiseEvent NodeConnected(CInt(Index))
    Do While True
      Try
        ' ReDim gives upper bound m_iMaxLonDatagrama, so the buffer holds 1101 bytes. Longer
        ' messages arrive in several NodeDataArrival events, and one event may carry parts of
        ' several messages.
        ReDim byData(m_iMaxLonDatagrama)
        iLen = m_sClientTCP(CInt(Index)).Read(byData, 0, byData.Length)

        If iLen > 0 Then
          ' Only the first iLen characters are kept, so the unused tail of the buffer is not
          ' passed on.
          RaiseEvent NodeDataArrival(CInt(Index), Mid$(System.Text.Encoding.Default.GetString(byData), 1, iLen))
        Else
          ' Read returns 0 when the peer has closed the connection.
          Exit Do
        End If
        System.Threading.Thread.Sleep(10)
      Catch ex As System.Exception
        Exit Do
      End Try
    Loop
    If Not m_sClientTCP(CInt(Index)) Is Nothing Then
      m_sClientTCP(CInt(Index)).Close()
      m_sClientTCP(CInt(Index)) = Nothing
    End If
    If Not m_oClientTCP(CInt(Index)) Is Nothing Then
      m_oClientTCP(CInt(Index)).Close()
      m_oClientTCP(CInt(Index)) = Nothing
    End If
    m_lClientTCP(CInt(Index)).bOcupat = False
    RaiseEvent NodeDisconnected(CInt(Index))
  End Sub
#End Region

End Class
