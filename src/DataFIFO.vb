Imports System.Timers

''' <summary>
''' Implementa els FIFOs per als missatges
''' </summary>
Friend Class DataFIFO

    Private m_oNodes() As Node 'Nodes dels FIFOs
    Private m_iMaxNode As Integer 'Numero de FIFOs
    Private m_iMaxCmd As Integer 'Longitut dels FIFOs

    Private m_iLabel As Integer

    Public m_iParRetDelNum As Integer  'Num. reintents abans de declarar trama retardada
    Public m_iParRetryNum As Integer   'Num. reintents abans de declarar comunicaci incorrecta
    Public m_iParRetryTOut As Integer  'Temps de timeout en decimes de segon

    Private Const PAR_RETDEL_NUM As Integer = 3
    Private Const PAR_RETRY_NUM As Integer = 3
    Private Const PAR_RETRY_TIME As Integer = (20)


    Private WithEvents m_oTimer As Timers.Timer

    Private Structure Node 'Node dels FIFOs
        Dim m_iIndexCmd As Integer
        Dim m_iNumCmd As Integer
        Dim m_iNumRetry As Integer
        Dim m_iTimeOut As Integer

        Dim m_iLabel() As Byte
        Dim m_sTxData() As String
        Dim m_sTxETB() As String
        Dim m_iTxGroup() As Integer
        Dim m_bTxRetry() As Boolean
        Dim m_iTxTOut() As Integer
    End Structure

    ''' <summary>
    ''' Instancia els FIFOs per al DataFIFO, i inicialitza el rellotge de control
    ''' </summary>
    ''' <param name="iMaxNode">Numero de nodes</param>
    ''' <param name="iMaxCmd">Numero de comandaments del node</param>
    Public Sub New(ByVal iMaxNode As Integer, ByVal iMaxCmd As Integer)

        m_iMaxNode = iMaxNode
        m_iMaxCmd = iMaxCmd

        m_iParRetDelNum = PAR_RETDEL_NUM
        m_iParRetryNum = PAR_RETRY_NUM
        m_iParRetryTOut = PAR_RETRY_TIME

        ' Nodes are indexed 0..MaxNode inclusive, so there are MaxNode+1 queues.
        ReDim m_oNodes(m_iMaxNode)

        Dim i As Integer
        For i = 0 To m_iMaxNode

            ' Slots run 0..MaxCmd, but only 1..MaxCmd hold frames.
            ReDim m_oNodes(i).m_iLabel(m_iMaxCmd)
            ReDim m_oNodes(i).m_sTxData(m_iMaxCmd)
            ReDim m_oNodes(i).m_sTxETB(m_iMaxCmd)
            ReDim m_oNodes(i).m_iTxGroup(m_iMaxCmd)
            ReDim m_oNodes(i).m_bTxRetry(m_iMaxCmd)
            ReDim m_oNodes(i).m_iTxTOut(m_iMaxCmd)

        Next

        Reset()

        Randomize()
        ' CInt rounds, so the start value lies in 1..128. GenNewLabel brings it back into 1..127.
        m_iLabel = CInt(Rnd() * &H7F) + 1

        m_oTimer = New Timers.Timer()
        ' Ticks are 100 ms, so timeouts count tenths of a second. The default of 20 gives 2 s.
        m_oTimer.Interval = 100
        m_oTimer.Enabled = True

    End Sub

    ''' <summary>
    ''' Esborra tots els FIFOs
    ''' </summary>
    Public Sub Reset()

        Dim i, n As Integer
        For i = 0 To m_iMaxNode

            ' The head starts at slot 1 because slot 0 is unused.
            m_oNodes(i).m_iIndexCmd = 1
            m_oNodes(i).m_iNumCmd = 0
            m_oNodes(i).m_iNumRetry = 0
            m_oNodes(i).m_iTimeOut = 0

            For n = 0 To m_iMaxCmd

                m_oNodes(i).m_iLabel(n) = 0
                m_oNodes(i).m_sTxData(n) = ""
                m_oNodes(i).m_sTxETB(n) = ""
                m_oNodes(i).m_iTxGroup(n) = 0
                m_oNodes(i).m_bTxRetry(n) = False
                m_oNodes(i).m_iTxTOut(n) = 0
            Next
        Next

    End Sub

    ''' <summary>
    ''' Introdueix una trama en un FIFO en concret.
    ''' Si la cua del FIFO estava buida, envia la trama inserida
    ''' </summary>
    ''' <param name="iNumNode">Numero de node [0..Nodes-1]</param>
    ''' <param name="iGroup">Grup al que pertanyen les dades</param>
    ''' <param name="sTxTrama">Dades a enviar</param>
    ''' <param name="sETB">Bloc d'enquadrament de la trama (protocol ASic) </param>
    ''' <returns>Numero de trames pendents d'enviar al FIFO</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function FIFO_IN(ByVal iNumNode As Integer, ByVal iGroup As Integer, ByVal bRetry As Boolean, ByVal sTxTrama As String, ByVal sETB As String, Optional ByRef iLabel As Byte = 0, Optional ByVal iTOut As Byte = &HFF) As Integer

        Dim iNumCmd As Integer
        Dim iPos As Integer

        ' When the queue is full the frame is dropped and 0 is returned, a value a successful call
        ' never gives.
        If m_oNodes(iNumNode).m_iNumCmd < m_iMaxCmd Then 'Hi ha FIFO
            ' Slots 1..MaxCmd form a ring and slot 0 is never used. Example with MaxCmd=4,
            ' IndexCmd=3, NumCmd=2: ((3+2-1) Mod 4)+1 = 1, so the tail wraps to slot 1.
            iPos = ((m_oNodes(iNumNode).m_iIndexCmd + m_oNodes(iNumNode).m_iNumCmd - 1) Mod m_iMaxCmd) + 1

            ' Label 0 asks for a new one. Generated labels are 1..127, so 0 never clashes with
            ' one. The chosen label goes back to the caller through iLabel.
            If iLabel = 0 Then
                iLabel = CByte(GenNewLabel())
            End If

            m_oNodes(iNumNode).m_iNumCmd = m_oNodes(iNumNode).m_iNumCmd + 1
            m_oNodes(iNumNode).m_iLabel(iPos) = iLabel
            m_oNodes(iNumNode).m_sTxData(iPos) = sTxTrama
            m_oNodes(iNumNode).m_sTxETB(iPos) = sETB
            m_oNodes(iNumNode).m_iTxGroup(iPos) = iGroup
            m_oNodes(iNumNode).m_bTxRetry(iPos) = bRetry
            ' The timeout is copied per frame here, so changing m_iParRetryTOut later leaves
            ' queued frames alone. Both 0 and &HFF mean the default.
            m_oNodes(iNumNode).m_iTxTOut(iPos) = m_iParRetryTOut

            If (iTOut <> &H0) And (iTOut <> &HFF) Then
                m_oNodes(iNumNode).m_iTxTOut(iPos) = iTOut
            End If

            iNumCmd = m_oNodes(iNumNode).m_iNumCmd


        Else
            iNumCmd = 0
        End If

        ' Only a frame that lands in an empty queue is sent here. Later ones wait until the head
        ' is answered, dropped or timed out.
        If iNumCmd = 1 Then 'El fifo estava buit, cal enviar la trama
            FIFO_Send(iNumNode)
        End If

        Return iNumCmd

    End Function


    Private Function GenNewLabel() As Integer
        ' Cycles through 1..127, e.g. 127 Mod 127 + 1 = 1. A start value of 128 maps to 2 on the
        ' first call.
        m_iLabel = m_iLabel Mod &H7F + 1
        Return m_iLabel
    End Function

    ''' <summary>
    ''' Esdeveniment rebut des del comm TCP/IP.
    ''' Si la trama esperada ha arribat, la treu del FIFO.
    ''' Si ha arribat la trama de retard, reenvia la trama
    ''' Descarta totes les altres
    ''' </summary>
    ''' <param name="iNumNode">Numero de node [0..Nodes-1]</param>
    ''' <param name="iGroup">Grup enviat</param>
    ''' <returns>TRUE = La trama ha estat reconeguda</returns>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function FIFO_Event(ByVal iNumNode As Integer, ByVal iGroup As Integer, Optional ByRef iLabel As Byte = 0) As Boolean

        Dim bTramaOK As Boolean = False

        ' With nothing queued, no reply or delay belongs to a frame.
        If m_oNodes(iNumNode).m_iNumCmd = 0 Then Return False

        ' Groups 0, 254 and 255 count as the reply to the head frame, whatever group it was sent
        ' with.
        If (iGroup = m_oNodes(iNumNode).m_iTxGroup(m_oNodes(iNumNode).m_iIndexCmd)) Or (iGroup = 0) Or (iGroup = 254) Or (iGroup = 255) Then 'La trama esta demanada
            m_oNodes(iNumNode).m_iTimeOut = 0
            iLabel = m_oNodes(iNumNode).m_iLabel(m_oNodes(iNumNode).m_iIndexCmd)
            If FIFO_OUT(iNumNode) <> 0 Then
                FIFO_Send(iNumNode)
            End If
            bTramaOK = True

        ElseIf (iGroup = 253) Then 'Trama retardada
            m_oNodes(iNumNode).m_iNumRetry = m_oNodes(iNumNode).m_iNumRetry + 1

            ' The retry count is shared with the timeout path and is reset only when a new head is
            ' sent. With a limit of 3, the first two delays resend and the third raises FrameDelay
            ' and drops the frame. A frame not marked for retry is reported and dropped on its
            ' first delay.
            If (m_oNodes(iNumNode).m_iNumRetry < m_iParRetDelNum) And _
               (m_oNodes(iNumNode).m_bTxRetry(m_oNodes(iNumNode).m_iIndexCmd)) Then

                FIFO_ReSend(iNumNode)
            Else
                m_oNodes(iNumNode).m_iTimeOut = 0
                RaiseEvent FrameDelay(iNumNode, m_oNodes(iNumNode).m_iLabel(m_oNodes(iNumNode).m_iIndexCmd))

                If FIFO_OUT(iNumNode) <> 0 Then
                    FIFO_Send(iNumNode)
                End If
            End If
            bTramaOK = True

        End If

        Return bTramaOK

    End Function

    ''' <summary>
    ''' Treu la primera trama del FIFO
    ''' </summary>
    ''' <param name="iNumNode">Numero de Node [0..Nodes-1]</param>
    ''' <returns>Numero de trames pendents d'enviar al FIFO</returns>
    Private Function FIFO_OUT(ByVal iNumNode As Integer) As Integer

        If m_oNodes(iNumNode).m_iNumCmd > 0 Then
            ' The head wraps within 1..MaxCmd just as the tail does.
            m_oNodes(iNumNode).m_iIndexCmd = (m_oNodes(iNumNode).m_iIndexCmd Mod m_iMaxCmd) + 1
            m_oNodes(iNumNode).m_iNumCmd = m_oNodes(iNumNode).m_iNumCmd - 1  'Corregeix la longitut del FIFO
        End If
        Return m_oNodes(iNumNode).m_iNumCmd

    End Function

    ''' <summary>
    ''' Envia la trama que hi ha al principi del buffer
    ''' </summary>
    ''' <param name="iNumNode">Numero de node [0..Nodes-1]</param>
    Private Function FIFO_Send(ByVal iNumNode As Integer) As Byte
        If (m_oNodes(iNumNode).m_iNumCmd > 0) Then
            ' Retries restart only for a new head. FIFO_ReSend keeps the count.
            m_oNodes(iNumNode).m_iNumRetry = 0
            FIFO_ReSend(iNumNode)
        End If
    End Function


    ''' <summary>
    ''' Reenvia la trama que hi ha al principi del FIFO 
    ''' </summary>
    ''' <param name="iNumNode">Numero de node [0..Nodes-1]</param>
    Private Function FIFO_ReSend(ByVal iNumNode As Integer) As Byte
        If (m_oNodes(iNumNode).m_iNumCmd > 0) Then
            ' The timeout is armed before EnviaTrama is raised. A reply handled inside that event
            ' clears it, and arming it afterwards would overwrite that.
            m_oNodes(iNumNode).m_iTimeOut = m_oNodes(iNumNode).m_iTxTOut(m_oNodes(iNumNode).m_iIndexCmd)

            RaiseEvent EnviaTrama(iNumNode, m_oNodes(iNumNode).m_sTxData(m_oNodes(iNumNode).m_iIndexCmd), m_oNodes(iNumNode).m_sTxETB(m_oNodes(iNumNode).m_iIndexCmd))
        End If
    End Function

    ''' <summary>
    ''' Decrementa el timeout de la trama acutal i reenvia o neteja el FIFO
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub m_oTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_oTimer.Elapsed

        Dim i As Integer
        For i = 0 To m_iMaxNode
            ' Zero means no frame on this node is awaiting a reply.
            If m_oNodes(i).m_iTimeOut <> 0 Then
                m_oNodes(i).m_iTimeOut = m_oNodes(i).m_iTimeOut - 1
                If m_oNodes(i).m_iTimeOut = 0 Then 'Time Out expirat

                    m_oNodes(i).m_iNumRetry = m_oNodes(i).m_iNumRetry + 1
                    ' With a limit of 3, a frame is sent at most three times before NodeTimeOut.
                    If m_oNodes(i).m_bTxRetry(m_oNodes(i).m_iIndexCmd) Then
                        If m_oNodes(i).m_iNumRetry < m_iParRetryNum Then
                            FIFO_ReSend(i)

                        Else
                            RaiseEvent NodeTimeOut(i, m_oNodes(i).m_iLabel(m_oNodes(i).m_iIndexCmd))
                            If FIFO_OUT(i) <> 0 Then
                                FIFO_Send(i)
                            End If
                        End If
                    Else
                        ' A frame without retry is dropped on timeout and no event is raised.
                        If FIFO_OUT(i) <> 0 Then
                            FIFO_Send(i)
                        End If

                    End If
                End If
            End If
        Next

    End Sub

    Public Event EnviaTrama(ByVal iNumNode As Integer, ByVal sData As String, ByVal sExtraData As String)
    Public Event NodeTimeOut(ByVal iNumNode As Integer, ByVal iLabel As Byte)
    Public Event FrameDelay(ByVal iNumNode As Integer, ByVal iLabel As Byte)

End Class
