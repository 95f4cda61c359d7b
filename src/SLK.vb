''' <summary>
''' Drives devices over UDP by building fixed 100-character binary frames for search, configure, hot
''' reset, description write and raw send, and by matching 100-character replies on their first
''' byte. Each of the five operations owns a slot (SCAN to ESP) in arrNode. There a global flag
''' marks the operation busy, so a second request returns 10, and a local flag marks that a reply is
''' still awaited. An operation method checks its arguments, sets the flags and sends;
''' m_oClientUDP_DataReceived clears the flags and raises the matching Ans event; a 100 ms timer
''' counts ticks per slot, frees any slot left busy too long and raises NodeTimeOut. The operation
''' methods and both handlers are Synchronized, so on one instance they run one at a time.
''' </summary>
Public Class SLK

  Const strCTLVER As String = "VER 2.01"

  Private Structure InfoTerminal
    Dim sModel As String
    Dim sVersio As String
    Dim sAddrCan As String
    Dim sDescrip As String
    Dim sFabrica As String
    Dim sIPAddr As String
    Dim sHWAddr As String
    Dim iLocalPort As Integer
    Dim iRemotePort As Integer
  End Structure

    WithEvents m_oClientUDP As UDPClient
    WithEvents m_oTimer As System.Timers.Timer

    Private Const TMAXARG As Integer = 830 'Longitud máxima de trama
    Private Const ESP_BLANC_40 As String = "                                        " '40 espacios en blanco
    Private Const NUMBLOCKS As Byte = 5
    Private Const NOHARD As Byte = 0
    Private Const KRETA As Byte = 1

    Private m_sBroadCast As String

    ''' <summary>
    ''' Holds per-slot state, indexed by the block constants. The global flag blocks new requests
    ''' for that operation, and the local flag means a reply is awaited. The tick counters count 100
    ''' ms timer ticks, and strLts is the frame resent at 25 ticks when ReTxEnTMO is set.
    ''' </summary>
    Private Structure ParamNode
        Dim bytEstatGlobal() As Byte
        Dim bytEstatLocal() As Byte
        Dim intTicGlobal() As Integer
        Dim intTicLocal() As Integer
        Dim strLts() As String
    End Structure

    Private Structure ParamBlock
        Dim ReTxEnTMO As Boolean
    End Structure

    Private arrNode As ParamNode
    ''' <summary>
    ''' Declared with upper bound NUMBLOCKS, so indices run 0 to 5; the block constants 1 to 5 index
    ''' it directly and index 0 stays unused by the loops.
    ''' </summary>
    Private arrBlock(NUMBLOCKS) As ParamBlock

    Const SCAN As Byte = 1
    Const CFG As Byte = 2
    Const RESET1 As Byte = 3
    Const DESC As Byte = 4
    Const ESP As Byte = 5

    Public Event AnsSearch(ByVal sMod As String, ByVal sVer As String, ByVal sACan As String, ByVal sDes As String, ByVal sFab As String, ByVal sIPA As String, ByVal sMAC As String, ByVal iLocP As Integer, ByVal iRemP As Integer)
    Public Event AnsConfigure(ByVal sDatos As String)
    Public Event AnsWriteDescription()
    Public Event AnsSendTrama(ByVal sTrama As String)
    Public Event NodeTimeOut()

    Public Sub New()
        m_oClientUDP = New UDPClient

        ' Each array also gets indices 0 to 5 so that SCAN (1) through ESP (5) can be used as
        ' indices without offset.
        ReDim arrNode.bytEstatGlobal(NUMBLOCKS)
        ReDim arrNode.bytEstatLocal(NUMBLOCKS)
        ReDim arrNode.intTicGlobal(NUMBLOCKS)
        ReDim arrNode.intTicLocal(NUMBLOCKS)
        ReDim arrNode.strLts(NUMBLOCKS)

        ' The timer runs from construction, but m_oTimer_Elapsed only counts ticks while the port
        ' is open.
        m_oTimer = New System.Timers.Timer
        ' With 100 ms per tick, the retransmit point of 25 ticks is about 2.5 s and the limit of
        ' more than 50 ticks is about 5.1 s.
        m_oTimer.Interval = 100
        m_oTimer.Start()
    End Sub

    Public Function GetVersion() As String
        GetVersion = strCTLVER
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function OpenPort(Optional ByVal sBroadCast As String = "255.255.255.255", Optional ByVal iHostPort As Integer = 2001) As Byte
        Dim bRet As Byte
        ' A result of 0 counts as success here; any other value is returned to the caller
        ' unchanged.
        bRet = m_oClientUDP.Connect(sBroadCast, 2000, iHostPort)
        If bRet = 0 Then
            ' Clearing every slot after a successful open drops busy flags left from an earlier
            ' session, which would otherwise make requests return 10.
            AllBlockOfNode_Reset()
        End If
        OpenPort = bRet
    End Function

    Public Function ClosePort() As Byte
        ClosePort = m_oClientUDP.Disconnect()
    End Function
    Public Function IsOpen() As Boolean
        IsOpen = m_oClientUDP.IsOpen
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function HotReset(ByVal sMAC As String) As Byte
        ' All slots are cleared first, so any pending operation is abandoned and the busy check in
        ' RESET1_HotReset always passes.
        AllBlockOfNode_Reset()
        HotReset = RESET1_HotReset(sMAC)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function Search(Optional ByVal bBroadCast As Boolean = False) As Byte
        Search = SCAN_Search(bBroadCast)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function Configure(ByVal sMAC As String, ByVal sConfig As String) As Byte
        Configure = CFG_Configure(sMAC, sConfig)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function WriteDescription(ByVal sMAC As String, ByVal sDescription As String) As Byte
        WriteDescription = DESC_WriteDesc(sMAC, sDescription)
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Function SendTrama(ByVal sTrama As String) As Byte
        SendTrama = ESP_SendTrama(sTrama)
    End Function

    ''' <summary>
    ''' Returns the SendData result; only SCAN_Search and ESP-free callers look at it, and
    ''' SCAN_Search treats 0 as success.
    ''' </summary>
    Private Function EnviaTrama(ByVal strTrama As String) As Byte
        EnviaTrama = (m_oClientUDP.SendData(strTrama, "", 0))
    End Function

    Private Sub ArrBlock_INITIALIZE()
        arrBlock(SCAN).ReTxEnTMO = False
        arrBlock(CFG).ReTxEnTMO = False
        arrBlock(RESET1).ReTxEnTMO = False
    End Sub

    Private Sub ArrNode_INITIALIZE()
        On Error Resume Next

        AllBlockOfNode_Reset()
    End Sub

    Private Sub AllBlockOfNode_Reset()
        Dim Block As Byte
        ' Walks slots 1 to 5; slot 0 is left as it is.
        For Block = 1 To NUMBLOCKS
            BlockOfNode_Reset(Block)
        Next Block
    End Sub

    Private Sub BlockOfNode_Reset(ByVal Block As Byte)
        arrNode.bytEstatGlobal(Block) = 0
        arrNode.bytEstatLocal(Block) = 0
        arrNode.intTicGlobal(Block) = 0
        arrNode.intTicLocal(Block) = 0
        arrNode.strLts(Block) = ""
    End Sub

    ''' <summary>
    ''' Builds a 100-byte reset frame: type byte 5, 89 zero bytes, the six MAC bytes at positions 91
    ''' to 96, then four zero bytes. Returns 10 if a reset is pending, 26 if the MAC is not 12
    ''' characters long, otherwise 0.
    ''' </summary>
    Private Function RESET1_HotReset(ByVal sHWAddress As String) As Byte
        Dim sTrama As String
        Dim bytRet As Byte
        Dim j As Integer

        bytRet = 0
        If arrNode.bytEstatGlobal(RESET1) Then bytRet = 10
        If Len(sHWAddress) <> 12 Then bytRet = 26
        If bytRet = 0 Then
            sTrama = Chr(&H5)
            For j = 1 To 89
                sTrama = sTrama & Chr(0)
            Next j
            For j = 0 To 5
                ' Each pair of hex digits becomes one byte, so "112233445566" gives the bytes
                ' &H11, &H22, &H33, &H44, &H55 and &H66.
                sTrama = sTrama & Chr(Val("&H" & Mid$(sHWAddress, 1 + (j * 2), 2)))
            Next j
            sTrama = sTrama & Chr(0) & Chr(0) & Chr(0) & Chr(0)
            ' The slot is marked busy before sending and the send result is not returned. If no
            ' reply arrives, the timer frees the slot after the tick limit.
            GlobalStart(RESET1)
            LocalStart(RESET1)
            EnviaTrama(sTrama)
        End If
        RESET1_HotReset = bytRet
    End Function

#Region "ESCÁNER"

    ''' <summary>
    ''' Builds a 100-byte search frame: type byte 1, 65 zero bytes, a broadcast flag byte at
    ''' position 67, then 33 zero bytes. Returns 10 if a search is pending, otherwise the send
    ''' result.
    ''' </summary>
    Private Function SCAN_Search(ByVal bBroadCast As Boolean) As Byte
        Dim sTrama As String
        Dim j As Byte
        Dim bytRet As Byte

        bytRet = 0
        If arrNode.bytEstatGlobal(SCAN) Then bytRet = 10

        If bytRet = 0 Then
            sTrama = Chr(&H1)  '1er byte a 1
            For j = 1 To 65
                sTrama = sTrama & Chr(0)
            Next j
            If bBroadCast Then
                sTrama = sTrama & Chr(1)
            Else
                sTrama = sTrama & Chr(0)
            End If
            For j = 1 To 33
                sTrama = sTrama & Chr(0)
            Next j
            bytRet = EnviaTrama(sTrama)
            ' Unlike the other operations, the slot is marked busy only after a successful send,
            ' so a failed send leaves a new search possible at once.
            If bytRet = 0 Then 'No hay error en el envio
                GlobalStart(SCAN)
                LocalStart(SCAN)
            End If
        End If
        SCAN_Search = bytRet
    End Function

    ''' <summary>
    ''' Claims any frame whose first byte is 2. It does not check whether a search was pending, so
    ''' each device reply, including several answers to one broadcast, raises AnsSearch.
    ''' </summary>
    Private Function SCAN_Event(ByVal sTrama As String) As Boolean
        Dim ST As InfoTerminal
        Dim bRet As Boolean

        bRet = False
        If Mid$(sTrama, 1, 1) = Chr(2) Then 'la trama rebuda es de scan
            LocalStop(SCAN)
            GlobalStop(SCAN)
            Str2Info(sTrama, ST)
            RaiseEvent AnsSearch(ST.sModel, ST.sVersio, ST.sAddrCan, ST.sDescrip, ST.sFabrica, ST.sIPAddr, ST.sHWAddr, ST.iLocalPort, ST.iRemotePort)
            bRet = True
        End If
        SCAN_Event = bRet
    End Function

#End Region

#Region "CONFIGURE"

    ''' <summary>
    ''' Returns 10 if busy, 24 for an unknown prefix, 25 for a wrong length and 26 for a bad MAC. On
    ''' success it sends a frame of type 3: 65 zero bytes, config characters 2 to 5 as raw text at
    ''' positions 67 to 70, and 16 config bytes. Four zeros, the six MAC bytes and four more zeros
    ''' follow, for 100 bytes in all.
    ''' </summary>
    Private Function CFG_Configure(ByVal sMAC As String, ByVal sConfig As String) As Byte
        Dim sTrama As String
        Dim bytRet As Byte
        Dim i As Integer
        Dim iLarg As Integer
        Dim bytConfig As Byte
        Dim bHabil As Boolean

        bytRet = 0
        If arrNode.bytEstatGlobal(CFG) Then bytRet = 10
        bHabil = True
        ' The leading "3" is optional for callers: "5201" becomes "35201", which matches the first
        ' case with length 5.
        If Mid$(sConfig, 1, 1) <> "3" Then
            sConfig = "3" & sConfig
        End If
        If bytRet = 0 Then
            ' For each prefix the expected length is 5 plus two hex digits per config byte. For
            ' example, "35101" carries 16 bytes, so 5 + 32 = 37 characters.
            Select Case Mid$(sConfig, 1, 5)
                Case "35201"
                    bytConfig = 0
                    iLarg = 5
                Case "35205"
                    bytConfig = 0
                    iLarg = 5
                Case "3521D"
                    bytConfig = 0
                    iLarg = 5
                Case "35101"
                    bytConfig = 16
                    iLarg = 37
                Case "35105"
                    bytConfig = 13
                    iLarg = 31
                Case "3511D"
                    bytConfig = 9
                    iLarg = 23
                Case "351FF"
                    bytConfig = 0
                    iLarg = 5
                ' This case matches only when the whole string is "353", because Mid$ then returns
                ' just three characters. Appending "00" makes it "35300", which meets the length
                ' of 5.
                Case "353"
                    sConfig = sConfig & "00"  'un bit para habilitar o deshabilitar y poner en blanco la segona serial
                    bytConfig = 0
                    iLarg = 5
                    bHabil = False
                Case Else
                    bytRet = 24 '"nplv i cfg correctes"
            End Select
            ' A wrong length (25) is reported only for a known prefix; a MAC that is not 12
            ' characters (26) is reported over either.
            If bytRet = 0 And iLarg <> Len(sConfig) Then bytRet = 25 '"nplv i la cfg correctes"
            If Len(sMAC) <> 12 Then bytRet = 26
        End If
        If bytRet = 0 Then
            GlobalStart(CFG)
            sTrama = Chr(&H3)
            For i = 1 To 65
                sTrama = sTrama & Chr(0) '64 bytes a 0, son el keylock
            Next i
            sTrama = sTrama & Mid$(sConfig, 2, 4) 'copiamos byte nplv, configuracion
            ' Config byte i is read from characters 4 + 2i and the next one, so the first byte
            ' comes from characters 6 and 7.
            For i = 1 To bytConfig 'conversion de tipo de trama 352010153200
                sTrama = sTrama & Chr(Val("&H" & Mid$(sConfig, 4 + (i * 2), 2)))
            Next i
            ' Pads to 16 config bytes, so the frame keeps its 100-byte size whatever bytConfig is.
            For i = (bytConfig + 1) To 16  'rellenamos posiciones vacias en la trama
                sTrama = sTrama & Chr(0)
            Next i
            sTrama = sTrama & Chr(0) & Chr(0) & Chr(0) & Chr(0)
            For i = 0 To 5 'convertimos la mac a hexadecimal
                sTrama = sTrama & Chr(Val("&H" & Mid$(sMAC, 1 + (i * 2), 2)))
            Next i
            sTrama = sTrama & Chr(0) & Chr(0) & Chr(0) & Chr(0)
            ' When bHabil is False (the "353" case), the slot is freed before sending, so no reply
            ' is awaited and no timeout follows.
            If bHabil Then
                GlobalStart(CFG)
                LocalStart(CFG)
            Else
                GlobalStop(CFG)
                LocalStop(CFG)
            End If
            EnviaTrama(sTrama)
        End If
        CFG_Configure = bytRet
    End Function

    ''' <summary>
    ''' A frame of type 4 is accepted only while a configure is both awaited and busy; both stops
    ''' clear their flags. The config section is decoded by Str2Cfg without the leading "4".
    ''' </summary>
    Private Function CFG_Event(ByVal sTrama As String) As Boolean
        Dim bRet As Boolean
        Dim sRet As String

        sRet = ""
        bRet = False
        If Mid$(sTrama, 1, 1) = Chr(4) Then
            If LocalStop(CFG) = True Then
                If GlobalStop(CFG) = True Then
                    Str2Cfg(sTrama, sRet, True)
                    RaiseEvent AnsConfigure(sRet)
                    bRet = True
                End If
            End If
        End If
        CFG_Event = bRet
    End Function

#End Region

#Region " DESCRIPCION"

    ''' <summary>
    ''' Returns 10 if busy, 26 for a bad MAC, otherwise 0. The frame of type &amp;HD puts the
    ''' 40-byte description at positions 27 to 66, the same place Str2Info reads it from a search
    ''' reply, and the MAC at 91 to 96.
    ''' </summary>
    Private Function DESC_WriteDesc(ByVal sMAC As String, ByVal sDesc As String) As Byte
        Dim sTrama As String
        Dim bytRet As Byte
        Dim i As Integer
        Dim bHabil As Boolean

        bytRet = 0
        If arrNode.bytEstatGlobal(DESC) Then bytRet = 10
        bHabil = True
        If bytRet = 0 Then
            ' Text is cut or padded to exactly 40 bytes with Chr(0). For example, "Door" gets 36
            ' NUL bytes, which Str2Info strips again when reading.
            If Len(sDesc) > 40 Then sDesc = Left$(sDesc, 40)
            While (Len(sDesc) < 40)
                sDesc = sDesc & Chr(0)
            End While
            If Len(sMAC) <> 12 Then bytRet = 26
        End If
        If bytRet = 0 Then
            GlobalStart(DESC)
            sTrama = Chr(&HD)
            For i = 1 To 25
                sTrama = sTrama & Chr(0)
            Next i
            sTrama = sTrama & sDesc
            For i = 1 To 24
                sTrama = sTrama & Chr(0)
            Next i
            For i = 0 To 5 'convertimos la mac a hexadecimal
                sTrama = sTrama & Chr(Val("&H" & Mid$(sMAC, 1 + (i * 2), 2)))
            Next i
            sTrama = sTrama & Chr(0) & Chr(0) & Chr(0) & Chr(0)
            If bHabil Then
                GlobalStart(DESC)
                LocalStart(DESC)
            Else
                GlobalStop(DESC)
                LocalStop(DESC)
            End If
            EnviaTrama(sTrama)
        End If
        DESC_WriteDesc = bytRet
    End Function

    Private Function DESC_Event(ByVal sTrama As String) As Boolean
        Dim bRet As Boolean

        bRet = False
        If Mid$(sTrama, 1, 1) = Chr(&HE) Then

            If LocalStop(DESC) = True Then
                If GlobalStop(DESC) = True Then
                    RaiseEvent AnsWriteDescription()
                    bRet = True
                End If
            End If

        End If
        DESC_Event = bRet
    End Function

#End Region

#Region "RESET2_ENVÍO_TRAMA"

    ''' <summary>
    ''' Sends the caller's frame as it is, with no length check. The receive handler only passes on
    ''' replies of exactly 100 characters.
    ''' </summary>
    Private Function ESP_SendTrama(ByVal sTrama As String) As Byte
        Dim bytRet As Byte

        bytRet = 0
        If arrNode.bytEstatGlobal(ESP) Then bytRet = 10

        If bytRet = 0 Then
            GlobalStart(ESP)
            LocalStart(ESP)
            EnviaTrama(sTrama)
        End If
        ESP_SendTrama = bytRet
    End Function

    ''' <summary>
    ''' Checks no frame type, so it takes any 100-character frame the earlier handlers left, but
    ''' only while a raw send is awaited.
    ''' </summary>
    Private Function ESP_Event(ByVal sTrama As String) As Boolean
        Dim bRet As Boolean

        bRet = False
        If LocalStop(ESP) = True Then
            If GlobalStop(ESP) = True Then
                RaiseEvent AnsSendTrama(sTrama)
                bRet = True
            End If

        End If
        ESP_Event = bRet
    End Function

#End Region

    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub m_oClientUDP_DataReceived(ByVal sData As String) Handles m_oClientUDP.DataReceived
        ' Frames of other lengths are dropped. The order matters: a type 2, 4 or &HE frame is
        ' claimed by its own handler before ESP_Event can treat it as a raw reply.
        If Len(sData) = 100 Then
            If SCAN_Event(sData) Then Exit Sub
            If CFG_Event(sData) Then Exit Sub
            If DESC_Event(sData) Then Exit Sub
            If ESP_Event(sData) Then Exit Sub

        End If
    End Sub

    Private Sub Test()
        Dim ST As InfoTerminal

        ST.sModel = "123456789012345678"
        ST.sVersio = "1234"
        ST.sAddrCan = "123"
        ST.sDescrip = "1234567890123456789012345678901234567890"
        ST.sFabrica = "12345678901234567890"
        ST.sIPAddr = "255.255.255.255"
        ST.sHWAddr = "112233445566"
        ST.iLocalPort = 5000
        ST.iRemotePort = 5000
        RaiseEvent AnsSearch(ST.sModel, ST.sVersio, ST.sAddrCan, ST.sDescrip, ST.sFabrica, ST.sIPAddr, ST.sHWAddr, ST.iLocalPort, ST.iRemotePort)
        RaiseEvent AnsSearch(ST.sModel, ST.sVersio, ST.sAddrCan, ST.sDescrip, ST.sFabrica, ST.sIPAddr, ST.sHWAddr, ST.iLocalPort, ST.iRemotePort)
    End Sub

    ''' <summary>
    ''' Search reply layout: type byte, model 2-19, version 20-23, 24-26, description 27-66,
    ''' manufacturer 20 bytes at 67-86, IP 87-90, MAC 91-96, then two 16-bit big-endian ports.
    ''' Model, description and manufacturer lose their NUL padding.
    ''' </summary>
    Private Sub Str2Info(ByVal sCad As String, ByRef pInfo As SLK.InfoTerminal)
        pInfo.sModel = Mid$(sCad, 2, 18)
        pInfo.sModel = Replace(pInfo.sModel, Chr(0), "")
        pInfo.sVersio = Mid$(sCad, 20, 4)
        pInfo.sAddrCan = Mid$(sCad, 24, 3)
        pInfo.sDescrip = Mid$(sCad, 27, 40)
        pInfo.sDescrip = Replace(pInfo.sDescrip, Chr(0), "")
        pInfo.sFabrica = Mid$(sCad, 67, 20)
        pInfo.sFabrica = Replace(pInfo.sFabrica, Chr(0), "")
        pInfo.sIPAddr = LTrim$(Str$(Asc(Mid$(sCad, 87, 1)))) & "." & LTrim$(Str$(Asc(Mid$(sCad, 88, 1)))) & "." & LTrim$(Str$(Asc(Mid$(sCad, 89, 1)))) & "." & LTrim$(Str$(Asc(Mid$(sCad, 90, 1))))
        ' Each byte becomes two upper-case hex digits, with "00" padding so that a byte of 10
        ' gives "0A" rather than "A".
        pInfo.sHWAddr = Right$("00" & Hex(Asc(Mid$(sCad, 91, 1))), 2) & Right$("00" & Hex(Asc(Mid$(sCad, 92, 1))), 2) & Right$("00" & Hex(Asc(Mid$(sCad, 93, 1))), 2) & Right$("00" & Hex(Asc(Mid$(sCad, 94, 1))), 2) & Right$("00" & Hex(Asc(Mid$(sCad, 95, 1))), 2) & Right$("00" & Hex(Asc(Mid$(sCad, 96, 1))), 2)
        ' The high byte comes first: bytes 7 and 209 give 7 * 256 + 209 = 2001.
        pInfo.iLocalPort = Asc(Mid$(sCad, 97, 1)) * 256 + Asc(Mid$(sCad, 98, 1))
        pInfo.iRemotePort = Asc(Mid$(sCad, 99, 1)) * 256 + Asc(Mid$(sCad, 100, 1))
    End Sub

    ''' <summary>
    ''' Mirrors the request layout: the 4 raw characters at 67-70, then the 16 bytes at 71-86 as two
    ''' hex digits each. That is 36 characters, or 37 with a leading "4" when bSin4 is False.
    ''' </summary>
    Private Sub Str2Cfg(ByVal sCad As String, ByRef sRet As String, ByVal bSin4 As Boolean)
        Dim i As Integer
        sRet = ""
        If bSin4 = False Then
            sRet = "4"
        End If
        sRet = sRet & Mid$(sCad, 67, 4)
        For i = 1 To 16
            sRet = sRet & Right$("00" & Hex(Asc(Mid$(sCad, 70 + i, 1))), 2)
        Next i
    End Sub

    Private Sub GlobalStart(ByVal Block As Byte)
        arrNode.bytEstatGlobal(Block) = 1       '' En ús
        arrNode.intTicGlobal(Block) = 0
    End Sub

    Private Sub LocalStart(ByVal Block As Byte)
        arrNode.bytEstatLocal(Block) = 1
        arrNode.intTicLocal(Block) = 0
    End Sub

    ''' <summary>
    ''' Returns whether a reply was awaited and always clears the local state. It also restarts the
    ''' global tick count, so the global limit is counted again from this point.
    ''' </summary>
    Private Function LocalStop(ByVal Block As Byte) As Boolean
        If arrNode.bytEstatLocal(Block) Then
            LocalStop = True
        Else
            LocalStop = False
        End If
        arrNode.bytEstatLocal(Block) = 0
        arrNode.intTicLocal(Block) = 0
        arrNode.strLts(Block) = ""
        arrNode.intTicGlobal(Block) = 0
    End Function

    ''' <summary>
    ''' Returns whether the operation was busy and always frees it. Callers require both stops to
    ''' return True before they raise an event.
    ''' </summary>
    Private Function GlobalStop(ByVal Block As Byte) As Boolean
        If arrNode.bytEstatGlobal(Block) Then
            GlobalStop = True
        Else
            GlobalStop = False
        End If
        arrNode.bytEstatGlobal(Block) = 0    '' Llibre!
    End Function


    ''' <summary>
    ''' Called once per slot on each tick. Counters grow only while their flag is set and are
    ''' otherwise held at 0. Returns True when the slot has just been reset for passing the limit.
    ''' </summary>
    Private Function TransactionTMO(ByVal Block As Byte) As Boolean
        '' Contador de Temps en Estació i Línia
        If arrNode.bytEstatGlobal(Block) Then
            arrNode.intTicGlobal(Block) = arrNode.intTicGlobal(Block) + 1
        Else
            arrNode.intTicGlobal(Block) = 0
        End If
        If arrNode.bytEstatLocal(Block) Then
            arrNode.intTicLocal(Block) = arrNode.intTicLocal(Block) + 1
        Else
            arrNode.intTicLocal(Block) = 0
        End If

        '' Re-TX dels Idempotents = Repetir automàticament Trama si Cas de Idempotent
        If arrNode.intTicLocal(Block) = 25 And arrBlock(Block).ReTxEnTMO Then
            EnviaTrama(arrNode.strLts(Block))
        End If
        ' The 51st tick of either counter clears the whole slot, flags included, so a new request
        ' for that operation is accepted again.
        If arrNode.intTicLocal(Block) > 50 Or arrNode.intTicGlobal(Block) > 50 Then
            BlockOfNode_Reset(Block)
            TransactionTMO = True
        Else
            TransactionTMO = False
        End If
    End Function

    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub m_oTimer_Elapsed(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs) Handles m_oTimer.Elapsed
        ' Errors inside a tick are skipped so that the timer keeps running.
        On Error Resume Next
        If m_oClientUDP.IsOpen Then
            Dim i As Byte
            Dim ret As Boolean
            ret = False
            For i = 1 To NUMBLOCKS
                ' VB Or does not short-circuit, so every slot is counted on each tick even after
                ' one has timed out. NodeTimeOut fires once per tick however many slots expired.
                ret = (ret Or TransactionTMO(i))
            Next i
            If ret Then
                RaiseEvent NodeTimeOut()
            End If
        End If


    End Sub
End Class
