Option Strict Off
Option Explicit On

Public Class KretaKSP
#Region "declares"
    'declaraciones para DLL usada
    Private Structure ParamNode
        Friend uiHardType As Byte
        Friend uiModel As Byte
        Friend uiAppId As Byte
        Friend uiNodeId As Byte
    End Structure

    Private Const strCTLVER As String = "VER 1.00"
    '--------------------------------------------------
    Private Const TMAXARG As Integer = 60
    '
    Private Const NOHARD As Byte = 0
    Private Const HARD_KRETA As Byte = 1
    '
    Private Const MAX_NODES As Integer = 1024
    Private Const MAX_APPID As Integer = 255
    Private Const MAX_NODEID As Integer = 255
    '
    Private Const FIFO_NUM_NODE As Integer = MAX_NODES
    Private Const FIFO_NUM_COMMAND As Integer = 10
    Private Const TIME_INTERVAL As Integer = 250
    Private Const PAR_RETDEL_NUM As Integer = 3
    '
    Private Const PAR_RETRY_NUM As Integer = 1
    Private Const PAR_RETRY_TOUT As Integer = 20
    '
    Private Const FPTX1_MAXOUTDATA As Integer = 880

    Private strGlobalRxTSerie As String
    Private blnRxTrace1 As Boolean
    Private sRemoteHost As String
    Private PortNum As Byte

    ''' <summary>
    ''' Slots 0 to MAX_NODES exist, but only 1 to MAX_NODES-1 are ever searched or assigned. Slot 0
    ''' is never filled, so a lookup that returns 0 (not found) lands on an entry whose type is
    ''' NOHARD.
    ''' </summary>
    Private arrNode(MAX_NODES) As ParamNode
    '
    WithEvents m_oDataFIFO As DataFIFO
    WithEvents m_oTimer As Timers.Timer
    WithEvents m_oKSPctl1 As KSP
    Private m_uiAppId As Byte
    Private m_uiNodeId As Byte

#End Region

#Region "events"

    'ANSWERS
    Public Event AnsSendGCR(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal sGCR As String, ByVal sETB As String, ByVal iLabel As Byte)    'Answer from frame send
    Public Event OnSendGCR(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal sGCR As String, ByVal sETB As String)       'Answer from frame send
    Public Event AnsTimeOut(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal iLabel As Byte)   'Answer to execution of command 
    Public Event AnsError(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal iLabel As Byte)   'Error on execution of command

    'NODE
    Public Event NodeTimeOut(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal iLabel As Byte)  'Node timout
    Public Event NodeConnected(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal uiCode1 As Byte, ByVal uiCode2 As Byte)    'Nodo connected
    Public Event NodeDisconnected(ByVal uiAppId As Byte, ByVal uiNodeId As Byte)    'Nodo Disconnected

#End Region

#Region "public methods"

    'Constructor
    Public Sub New()
        m_oDataFIFO = New DataFIFO(FIFO_NUM_NODE, FIFO_NUM_COMMAND)
        m_oDataFIFO.m_iParRetDelNum = PAR_RETDEL_NUM
        m_oDataFIFO.m_iParRetryNum = PAR_RETRY_NUM
        m_oDataFIFO.m_iParRetryTOut = PAR_RETRY_TOUT
        m_oKSPctl1 = New KSP
        m_oTimer = New Timers.Timer
        ' The timer starts as soon as the object is constructed and fires every 100 ms.
        m_oTimer.Interval = 100
        m_oTimer.Enabled = True
    End Sub

    'Get version
    Public Function GetVersion() As String
        GetVersion = strCTLVER & " -- KSP: " & m_oKSPctl1.GetVersion
    End Function

    'Set configuration
    Public Function SetConfigOCX(ByVal sParam As String, ByVal iValue As Integer) As Byte
        ' Names must match exactly. Any other name is forwarded to the KSP, and its result is
        ' returned unchanged.
        Select Case sParam
            Case "PAR_RETDEL_NUM"   'nºde intentos de envio sin recibir Delay
                m_oDataFIFO.m_iParRetDelNum = iValue

            Case "PAR_RETRY_NUM"    'nºde intentos de envio de la trama
                m_oDataFIFO.m_iParRetryNum = iValue

            Case "PAR_RETRY_TOUT"
                m_oDataFIFO.m_iParRetryTOut = iValue

            Case Else               'otro, lo pasa la KSP
                Return m_oKSPctl1.SetConfigOCX(sParam, iValue)
        End Select

        ' The three FIFO parameters always report 0, and the value is not range-checked.
        Return 0
    End Function

    'Open Port UDP
    Public Function OpenPortUDP(ByVal sAddress As String, Optional ByVal iLocalPort As Integer = 6001) As Byte
        ' The remote port is always 6000. Only the local port can be chosen, and it defaults to
        ' 6001.
        Return m_oKSPctl1.OpenPortUDP(sAddress, iLocalPort, 6000)
    End Function

    'Close port
    Public Function ClosePort() As Byte
        Dim iRes As Byte
        iRes = m_oKSPctl1.ClosePort
        ' The table is cleared even if closing failed, so every node must be registered again
        ' after reopening.
        ResetAllNodes()
        Return iRes
    End Function

    'Open Server TCP
    Public Function OpenServerTCP(ByVal iLocalPort As Integer) As Byte
        Return m_oKSPctl1.OpenServerTCP(iLocalPort)
    End Function

    'Close Server TCP
    Public Function CloseServerTCP() As Byte
        Return m_oKSPctl1.CloseServerTCP
    End Function

    'Checks validity for AppId,NodeId
    Public Function SetUpKreta(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, Optional ByVal sIPAddress As String = "") As Byte
        ' guarda el nodo si ya existe o hay un hueco libre
        Dim iNumNode As Integer

        ChkAddress(uiAppId, uiNodeId)
        iNumNode = SetUpNode(uiAppId, uiNodeId, HARD_KRETA, 0, sIPAddress)
        ' 11 means no slot was free or the KSP refused the node.
        If iNumNode = 0 Then Return 11
        Return 0
    End Function

    'Send frame GCR and expect ETB
    Public Function SendGCR(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal sGCR As String, Optional ByVal sETB As String = "", Optional ByRef iLabel As Byte = 0, Optional ByVal iTOut As Byte = 255) As Byte
        Dim iNumNode As Integer
        ChkAddress(uiAppId, uiNodeId)
        iNumNode = SearchNode(uiAppId, uiNodeId)

        ' An unregistered node gives index 0, whose type is always NOHARD, so the call returns 2
        ' instead of failing on the array.
        Select Case arrNode(iNumNode).uiHardType
            Case NOHARD
                Return 2

            Case HARD_KRETA
                Return GCR_Send(iNumNode, sGCR, sETB, iLabel, iTOut)

            Case Else
                Return 3
        End Select
    End Function

#End Region

#Region "private methods"

    'genera una trama a enviar
    Private Function GeneraTrama(ByVal OpC As Byte, ByVal NA As Integer, ByVal Arg() As Byte) As String
        On Error Resume Next
        Dim iCT As Integer
        Dim sData As String
        '
        sData = Chr(OpC)
        ' Arg is read from index 1, so Arg(0) is ignored. With NA = 0 the frame is just the opcode
        ' character.
        For iCT = 1 To NA
            sData = sData & Chr(Arg(iCT))
        Next

        'se devuelve
        Return sData
    End Function

    'send data KSP
    Private Function EnviaTrama(ByVal iNumNode As Integer, ByVal sData As String, Optional ByVal sExtraData As String = "") As Byte
        Return m_oKSPctl1.SendTrama(arrNode(iNumNode).uiAppId, arrNode(iNumNode).uiNodeId, sData, sExtraData, 255)
    End Function

    'set up node. If the specified node already exists then its type is modified
    Private Function SetUpNode(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal uiHardType As Byte, ByVal uiModel As Byte, ByVal sIPAddress As String) As Integer
        Dim iFreeNode As Integer
        Dim iNumNode As Integer
        ' primero comprueba si ya existe
        iNumNode = SearchNode(uiAppId, uiNodeId)
        If iNumNode <> 0 Then
            ' reescribe los valores
            If m_oKSPctl1.SetUpNode(uiAppId, uiNodeId, sIPAddress) = 0 Then
                arrNode(iNumNode).uiAppId = uiAppId
                arrNode(iNumNode).uiNodeId = uiNodeId
                arrNode(iNumNode).uiHardType = uiHardType
                arrNode(iNumNode).uiModel = uiModel
            Else
                ' If the KSP rejects the update, the existing entry keeps its old values and its
                ' index is still returned, so SetUpKreta reports success.
                Return iNumNode
            End If
        Else
            'no existe, busca uno libre
            iFreeNode = 1
            ' Takes the first free slot only, and Exit Do stops the scan even when the KSP rejects
            ' the node. 0 therefore means either a full table or a rejection.
            Do While iNumNode < 1 And iFreeNode < MAX_NODES
                If arrNode(iFreeNode).uiHardType = NOHARD Then
                    If m_oKSPctl1.SetUpNode(uiAppId, uiNodeId, sIPAddress) = 0 Then
                        arrNode(iFreeNode).uiAppId = uiAppId
                        arrNode(iFreeNode).uiNodeId = uiNodeId
                        arrNode(iFreeNode).uiHardType = uiHardType
                        arrNode(iFreeNode).uiModel = uiModel
                        iNumNode = iFreeNode
                    Else
                        Return 0
                    End If
                    Exit Do
                End If
                iFreeNode = iFreeNode + 1
            Loop
        End If
        Return iNumNode
    End Function

    'Disconnect node. No more frames will be sent through this node.
    Private Function DisconnectNode(ByVal uiAppId As Byte, ByVal uiNodeId As Byte) As Integer
        Dim iNumNode As Integer
        iNumNode = SearchNode(uiAppId, uiNodeId)
        If iNumNode <> 0 Then
            arrNode(iNumNode).uiAppId = 0
            arrNode(iNumNode).uiNodeId = 0
            arrNode(iNumNode).uiHardType = 0
            arrNode(iNumNode).uiModel = 0
        End If
        Return iNumNode
    End Function

    'devuelve iNumNode(posicion en la tabla), o 0 si no esta
    Private Function SearchNode(ByVal uiAppId As Byte, ByVal uiNodeId As Byte) As Integer
        Dim iSNodeNum As Integer
        iSNodeNum = 1
        SearchNode = 0
        Do While SearchNode < 1 And iSNodeNum < MAX_NODES
            ' Freed slots have AppId 0 and NodeId 0, so the type test keeps them from matching a
            ' real node 0/0.
            If arrNode(iSNodeNum).uiHardType <> NOHARD Then
                If arrNode(iSNodeNum).uiAppId = uiAppId And arrNode(iSNodeNum).uiNodeId = uiNodeId Then
                    SearchNode = iSNodeNum 'encontrado
                End If
            End If
            iSNodeNum = iSNodeNum + 1
        Loop
    End Function

    'desconecta todos los nodos
    Private Sub ResetAllNodes()
        Dim iNumNode As Integer
        For iNumNode = 0 To MAX_NODES
            arrNode(iNumNode).uiHardType = NOHARD
            arrNode(iNumNode).uiModel = 0
            arrNode(iNumNode).uiAppId = 0
            arrNode(iNumNode).uiNodeId = 0
        Next
    End Sub

    'envío de una trama
    Private Function GCR_Send(ByVal iNumNode As Integer, ByVal sGCR As String, ByVal sETB As String, ByRef iLabel As Byte, ByVal iTOut As Byte) As Byte
        Dim bGet_ETB As Boolean
        Dim iResCode As Integer

        If m_oKSPctl1.IsOpen = False Then
            Return 1
        End If
        ' The first three characters give the result code plus 1100. For example, "123ABC" gives
        ' 1223, and non-numeric text gives 1100.
        iResCode = CInt(Val(Left$(sGCR, 3)) + 1100)

        ' Anyadir trama a la FIFO
        bGet_ETB = True
        If iTOut = 0 Then
            bGet_ETB = False
        End If
        ' A rejected FIFO entry is reported with 10 as the error code.
        If m_oDataFIFO.FIFO_IN(iNumNode, iResCode, True, sGCR, sETB, iLabel, iTOut) = 0 Then
            Return 10
        End If
        Return 0
    End Function

    'procesa los datos recibidos de un nodo Kreta o el resultado de un envío de trama GCR
    Private Function GCR_Event(ByVal iNumNode As Integer, ByRef sGCR As String, ByRef sETB As String) As Boolean
        Dim iResCode As Integer
        Dim iLabel As Byte

        GCR_Event = False
        ' The answer side uses an offset of 1000, so "123ABC" gives 1123. ERROR and TIMEOUT ignore
        ' this value and pass 254 or 255 instead.
        iResCode = CInt(Val(Left$(sGCR, 3)) + 1000)
        Select Case sGCR
            Case "ERROR"
                ' error en la ejecución de la orden
                m_oDataFIFO.FIFO_Event(iNumNode, 254, iLabel)   'borrar todas las tramas
                RaiseEvent AnsError(arrNode(iNumNode).uiAppId, arrNode(iNumNode).uiNodeId, iLabel)
                GCR_Event = True

            Case "TIMEOUT"
                ' timeout en la ejecución de la orden
                m_oDataFIFO.FIFO_Event(iNumNode, 255, iLabel)
                RaiseEvent AnsTimeOut(arrNode(iNumNode).uiAppId, arrNode(iNumNode).uiNodeId, iLabel)
                GCR_Event = True

            Case Else
                m_oDataFIFO.FIFO_Event(iNumNode, iResCode, iLabel)      'elimina la trama ejecutada de la fifo
                ' A nonzero label means the FIFO matched this frame to a pending command. Zero
                ' means no pending command was matched.
                If iLabel <> 0 Then
                    'respuesta a un envio de trama GCR
                    RaiseEvent AnsSendGCR(arrNode(iNumNode).uiAppId, arrNode(iNumNode).uiNodeId, sGCR, sETB, iLabel)
                Else
                    RaiseEvent OnSendGCR(arrNode(iNumNode).uiAppId, arrNode(iNumNode).uiNodeId, sGCR, sETB)
                End If

                GCR_Event = True
        End Select
    End Function

#End Region

#Region "check addresses"

    'Check valid addresses
    Private Sub ChkAddress(ByRef uiAppId As Byte, ByRef uiNodeId As Byte)
        ' Reduces each id modulo 256. The parameters are ByRef, so callers go on using the reduced
        ' values.
        uiAppId = uiAppId Mod (MAX_APPID + 1)
        uiNodeId = uiNodeId Mod (MAX_NODEID + 1)
    End Sub

    'check userid
    Private Function ChkUserId(ByVal sUserId As String) As Boolean
        ChkUserId = True
        If KLib.ChkHexString(sUserId, 10) = False Then
            ChkUserId = False
        ElseIf sUserId = "FFFFFFFFFF" Then
            ChkUserId = False
        ElseIf sUserId = "0000000000" Then
            ChkUserId = False
        End If
    End Function

#End Region

#Region "KSP events"

    'v 1.14
    Private Sub m_oDataFIFO_EnviaTrama(ByVal iNumNode As Integer, ByVal sData As String, ByVal sExtraData As String) Handles m_oDataFIFO.EnviaTrama
        EnviaTrama(iNumNode, sData, sExtraData)
    End Sub

    'v1.14
    'Frame delayed
    Private Sub m_oDataFIFO_FrameDelay(ByVal iNumNode As Integer, ByVal iLabel As Byte) Handles m_oDataFIFO.FrameDelay
    End Sub

    'v1.14
    'NODE TIME OUT
    '  Attention!!!sustituida por el timeout de la FIFO
    Private Sub m_oDataFIFO_NodeTimeOut(ByVal iNumNode As Integer, ByVal iLabel As Byte) Handles m_oDataFIFO.NodeTimeOut
        ' iNumNode comes from the FIFO and is used directly as the table index.
        RaiseEvent NodeTimeOut(arrNode(iNumNode).uiAppId, arrNode(iNumNode).uiNodeId, iLabel)
    End Sub

    'Kreta on event
    Private Sub m_oKSPctl1_OnEvent(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal sGCR As String, ByVal sETB As String) Handles m_oKSPctl1.OnEvent
        RebTrama(uiAppId, uiNodeId, sGCR, sETB)
    End Sub

    'Kreta answer code received
    Private Sub m_oKSPctl1_AnsTrama(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal sGCR As String, ByVal sETB As String) Handles m_oKSPctl1.AnsTrama
        RebTrama(uiAppId, uiNodeId, sGCR, sETB)
    End Sub

    'rebTrama 
    '  Trama recibida, en sGCR Y sETB
    Private Sub RebTrama(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByRef sGCR As String, ByRef sETB As String)

        Dim iNumNode As Integer

        'se busca NODO
        iNumNode = SearchNode(uiAppId, uiNodeId)

        ' procesa los mensajes recibidos en función del tipo de participación que tiene el nodo
        Select Case arrNode(iNumNode).uiHardType
            Case HARD_KRETA 'Kreta
                GCR_Event(iNumNode, sGCR, sETB)
        End Select

    End Sub


    'Node connected
    Private Sub m_oKSPctl1_NodeConnected(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal uiCode1 As Byte, ByVal uiCode2 As Byte) Handles m_oKSPctl1.NodeConnected
        Dim uiHardType As Byte
        Dim uiModel As Byte

        Select Case uiCode1
            Case 107
                uiHardType = HARD_KRETA
        End Select

        ' Any uiCode1 other than 107 leaves uiHardType at NOHARD. The entry is then stored as a
        ' free slot that SearchNode never finds, but NodeConnected is still raised.
        If SetUpNode(uiAppId, uiNodeId, uiHardType, uiModel, "") <> 0 Then
            RaiseEvent NodeConnected(uiAppId, uiNodeId, uiCode1, uiCode2)
        End If
    End Sub

    'Node Disconnected 
    Private Sub m_oKSPctl1_NodeDisconnected(ByVal uiAppId As Byte, ByVal uiNodeId As Byte) Handles m_oKSPctl1.NodeDisconnected
        ' NodeDisconnected is raised even when the node was not in the table.
        DisconnectNode(uiAppId, uiNodeId)
        RaiseEvent NodeDisconnected(uiAppId, uiNodeId)
    End Sub

    'v1.17 Node Time Out
    Private Sub m_oKSPctl1_NodeTimeOut(ByVal uiAppId As Byte, ByVal uiNodeId As Byte) Handles m_oKSPctl1.NodeTimeOut
    End Sub

    'v1.17 Acks and Nacks
    Private Sub m_oKSPctl1_AnsNACK(ByVal uiAppId As Byte, ByVal uiNodeId As Byte, ByVal uiCode As Byte) Handles m_oKSPctl1.AnsNACK
    End Sub

#End Region

End Class
