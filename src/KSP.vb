Imports System.Threading
Imports System.Timers

Public Class KSP
	Private Const strCTLVER As String = "VER 2.31"

	''' <summary>
	''' Records whether COM or UDP was opened; OpenPortCom refuses while it is not PORT_NONE and
	''' ClosePort uses it to choose what to disconnect. The TCP server is not tracked here.
	''' </summary>
	Private m_iPortType As Byte

	Private Const PORT_NONE As Byte = 0
	Private Const PORT_COM As Byte = 1
	Private Const PORT_TCP As Byte = 2
	Private Const PORT_UDP As Byte = 3
	Private Const PORT_SVR As Byte = 10

	Private WithEvents m_oSerialCom As SerialCom
	Private WithEvents m_oUDPSocket As UDPClient
	Private WithEvents m_oTCPServer As ServerTCP
	Private WithEvents m_oTimer As System.Timers.Timer
	''' <summary>
	''' Single-holder lock taken by IniCtrlEnvTrama around free-slot allocation in the send table.
	''' </summary>
	Private Shared m_oSemaphore As Semaphore

	Private Const MAX_LIST_NODE As Byte = 250
	''' <summary>
	''' Indexes run 0 to 250; a node lookup result of 0 means "not found".
	''' </summary>
	Private m_cListNodeNB(MAX_LIST_NODE) As ListNodeUDP
	''' <summary>
	''' Slot index equals the connection index reported by the TCP server; slots 1 to 250 are used,
	''' and &amp;HFF ids mark a client that has not identified itself.
	''' </summary>
	Private m_cListClientTCP(MAX_LIST_NODE) As ListClientTCP
	''' <summary>
	''' STX and ETX codes that wrap every frame on the serial and TCP transports.
	''' </summary>
	Private Const ITSERIE As Byte = 2
	Private Const FTSERIE As Byte = 3
	Private Const XON As Byte = 17
	Private Const XOFF As Byte = 19
	Private Const TMAXARG As Integer = 830
	''' <summary>
	''' Label counter, seeded at random in New and advanced by GetNewEtiq before each new frame.
	''' </summary>
	Private m_iNumTrama As Integer

	Private Const KSPUDP_RETRY_NUM As Byte = 3
	Private m_iKSPUDP_RetryNum As Byte = KSPUDP_RETRY_NUM
	Private Const KSPTCP_RETRY_NUM As Byte = 1
	Private m_iKSPTCP_RetryNum As Byte = KSPTCP_RETRY_NUM

	''' <summary>
	''' Timeouts below count 100 ms timer ticks: 7 gives about 0.7 s before a UDP or serial retry,
	''' 20 gives 2 s for TCP.
	''' </summary>
	Private Const KSPUDP_RETRY_TOUT As Byte = 7
	Private m_iKSPUDP_RetryTOut As Byte = KSPUDP_RETRY_TOUT
	Private Const KSPTCP_RETRY_TOUT As Byte = 20
	Private m_iKSPTCP_RetryTOut As Byte = KSPTCP_RETRY_TOUT

	''' <summary>
	''' Lifetime of a received-frame record used to drop repeats, reloaded each time the same frame
	''' is seen again.
	''' </summary>
	Private Const KSP_REB_TOUT As Byte = 7
	Private m_iKSP_RebTOut As Byte = KSP_REB_TOUT

	''' <summary>
	''' Ticks a new TCP client has to send its first frame before CtrlClientsTCP reacts; 40 is 4 s.
	''' </summary>
	Private Const KSPTCP_INFO_TOUT As Byte = 40
	Private m_iKSPTCP_InfoTOut As Byte = KSPTCP_INFO_TOUT

	Private Const MAX_CTRL_TRAMA As Integer = 1500
	''' <summary>
	''' Slots 1 to 1500 are used in both tables, so 0 can mean "no slot" in return values.
	''' </summary>
	Private cCtrlEnvTrama(MAX_CTRL_TRAMA) As CtrlTrama
	Private cCtrlRebTrama(MAX_CTRL_TRAMA) As CtrlTrama
	''' <summary>
	''' Holds a partial serial frame between DataReceived calls.
	''' </summary>
	Private m_sRxCOM As String
	''' <summary>
	''' When True, received data events are raised as the Hex variants, with payload and extra data
	''' as hex text.
	''' </summary>
	Public m_bEsHex As Boolean

	Public Sub New()
		m_bEsHex = False

		m_oSerialCom = New SerialCom
		m_oUDPSocket = New UDPClient
		m_oTCPServer = New ServerTCP
		m_oSemaphore = New Semaphore(1, 1)

		Call ResetNodeList()
		Call ResetClientList()

		m_oTimer = New System.Timers.Timer
		' Every tick drives all timeouts in this class, so each timeout constant above is a
		' multiple of 100 ms.
		m_oTimer.Interval = 100
		m_oTimer.Enabled = True

		Randomize()
		m_iNumTrama = CInt(128 * Rnd())
	End Sub

	Public Function GetVersion() As String
		GetVersion = strCTLVER
	End Function

	''' <summary>
	''' Returns 0 for names handled here and forwards any other name to the TCP server's own
	''' SetConfigOCX. CByte throws for values outside 0 to 255.
	''' </summary>
	Public Function SetConfigOCX(sParam As String, iValue As Integer) As Byte
		SetConfigOCX = 0
		Select Case sParam
			Case "KSP_RETRY_TOUT", "KSPUDP_RETRY_TOUT" : m_iKSPUDP_RetryTOut = CByte(iValue)
			Case "KSPTCP_RETRY_TOUT" : m_iKSPTCP_RetryTOut = CByte(iValue)

			Case "KSP_RETRY_NUM", "KSPUDP_RETRY_NUM" : m_iKSPUDP_RetryNum = CByte(iValue)
			Case "KSPTCP_RETRY_NUM" : m_iKSPTCP_RetryNum = CByte(iValue)

			Case "KSP_REB_T_TOUT" : m_iKSP_RebTOut = CByte(iValue)

			Case "KSPTCP_INFO_TOUT" : m_iKSPTCP_InfoTOut = CByte(iValue)

			Case Else : SetConfigOCX = m_oTCPServer.SetConfigOCX(sParam, iValue)
		End Select
	End Function

	''' <summary>
	''' Returns 251 when a port is already open and 252 for port 0. Port 3 with the default gives
	''' the connection string "3,19200,n,8,1".
	''' </summary>
	Public Function OpenPortCom(iPortNo As Byte, Optional sParam As String = "19200,n,8,1") As Byte
		If m_iPortType <> PORT_NONE Then
			OpenPortCom = 251
		Else
			If iPortNo > 255 Then
				OpenPortCom = 252

			ElseIf iPortNo < 1 Then
				OpenPortCom = 252

			Else
				OpenPortCom = m_oSerialCom.Connect(CStr(iPortNo) & "," & sParam)
				' Set before checking the result, so ClosePortCom on failure resets it to
				' PORT_NONE.
				m_iPortType = PORT_COM
				If OpenPortCom <> 0 Then ClosePortCom()
			End If
		End If
	End Function

	Private Function ClosePortCom() As Byte
		m_iPortType = PORT_NONE
		ClosePortCom = m_oSerialCom.Disconnect()
	End Function

	''' <summary>
	''' Marks the port as UDP only when Connect returns 0; unlike OpenPortCom it does not check for
	''' an already open port.
	''' </summary>
	Public Function OpenPortUDP(sUDPAddress As String, Optional iLocalPort As Integer = 6001, Optional iRemotePort As Integer = 6000) As Byte
		OpenPortUDP = m_oUDPSocket.Connect(sUDPAddress, iRemotePort, iLocalPort)
		If OpenPortUDP = 0 Then m_iPortType = PORT_UDP
	End Function

	Private Function ClosePortUDP() As Byte
		ClosePortUDP = m_oUDPSocket.Disconnect()
	End Function

	''' <summary>
	''' Runs independently of m_iPortType, so it can be open alongside COM or UDP and ClosePort does
	''' not stop it.
	''' </summary>
	Public Function OpenServerTCP(iLocalPort As Integer) As Byte
		OpenServerTCP = m_oTCPServer.Connect(iLocalPort)
	End Function

	Public Function CloseServerTCP() As Byte
		CloseServerTCP = m_oTCPServer.Disconnect()
	End Function

	''' <summary>
	''' Returns 0 when neither COM nor UDP was open. Every pending sent and received frame is
	''' discarded, so no timeout or retry fires for them afterwards.
	''' </summary>
	Public Function ClosePort() As Byte
		Select Case m_iPortType
			Case PORT_COM : ClosePort = ClosePortCom()
			Case PORT_UDP : ClosePort = ClosePortUDP()
		End Select
		m_iPortType = PORT_NONE

		Call CtrlTramaReset()
	End Function

	Function IsOpen() As Boolean
		If Not (m_oTCPServer.IsReady) And Not (m_oUDPSocket.IsOpen) And Not (m_oSerialCom.IsOpen) Then
			IsOpen = False
		Else
			IsOpen = True
		End If
	End Function

	''' <summary>
	''' Clears all 251 slots, including slot 0.
	''' </summary>
	Public Function ResetNodeList() As Byte
		Dim i As Integer

		ResetNodeList = 0
		For i = 0 To MAX_LIST_NODE
			m_cListNodeNB(i).bOcupat = False
			m_cListNodeNB(i).sIPAddress = ""
			m_cListNodeNB(i).uiAppId = 0
			m_cListNodeNB(i).uiNodeId = 0
		Next i
	End Function

	Private Function ResetClientList() As Byte
		Dim i As Integer

		For i = 1 To MAX_LIST_NODE
			m_cListClientTCP(i).uiAppId = &HFF
			m_cListClientTCP(i).uiNodeId = &HFF
			m_cListClientTCP(i).uiTimeOut = 0
			m_cListClientTCP(i).bOcupat = False
		Next i
	End Function

	''' <summary>
	''' Returns 1 when no transport is open, 0 for an empty address without storing anything, and 11
	''' when the table is full. An existing entry for the same ids is overwritten; otherwise the
	''' loop does not stop early, so the highest-numbered free slot is taken.
	''' </summary>
	Public Function SetUpNode(uiAppId As Byte, uiNodeId As Byte, Optional sIPAddress As String = "") As Byte
		Dim i As Integer, iNodeP As Integer

		If Not m_oSerialCom.IsOpen() And Not m_oUDPSocket.IsOpen() And Not m_oTCPServer.IsReady() Then
			SetUpNode = 1
		Else
			If sIPAddress = "" Then
				SetUpNode = 0
			Else
				iNodeP = EsNodeEsp(uiAppId, uiNodeId)
				If iNodeP = 0 Then
					'Buscar node lliure
					For i = 1 To MAX_LIST_NODE
						If Not (m_cListNodeNB(i).bOcupat) Then iNodeP = i
					Next i
				End If

				If iNodeP = 0 Then
					SetUpNode = 11
				Else
					'Guardar node
					m_cListNodeNB(iNodeP).sIPAddress = sIPAddress
					m_cListNodeNB(iNodeP).uiAppId = uiAppId
					m_cListNodeNB(iNodeP).uiNodeId = uiNodeId
					m_cListNodeNB(iNodeP).bOcupat = True
					SetUpNode = 0
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Returns 0 whether or not the node was registered.
	''' </summary>
	Public Function DisconnectNode(uiAppId As Byte, uiNodeId As Byte) As Byte
		Dim iNodeP As Integer

		iNodeP = EsNodeEsp(uiAppId, uiNodeId)
		If iNodeP <> 0 Then
			m_cListNodeNB(iNodeP).sIPAddress = ""
			m_cListNodeNB(iNodeP).uiAppId = 0
			m_cListNodeNB(iNodeP).uiNodeId = 0
			m_cListNodeNB(iNodeP).bOcupat = False
		End If

		DisconnectNode = 0
	End Function

	''' <summary>
	''' Hex input must have an even length (otherwise 250); it is turned into binary here and
	''' re-encoded to hex by SendTrama_Basic.
	''' </summary>
	Public Function SendTramaHex(uiAppId As Byte, uiNodeId As Byte, sData As String, Optional sExtraData As String = "", Optional iRespTOUT As Byte = 255) As Byte
		If Len(sData) Mod 2 = 0 Then
			SendTramaHex = SendTrama_Basic(uiAppId, uiNodeId, KLib.Hex2Bin(sData), KLib.Hex2Bin(sExtraData), iRespTOUT)
		Else
			SendTramaHex = 250
		End If
	End Function

	Public Function SendTrama(uiAppId As Byte, uiNodeId As Byte, sData As String, Optional sExtraData As String = "", Optional iRespTOUT As Byte = 255) As Byte
		SendTrama = SendTrama_Basic(uiAppId, uiNodeId, sData, sExtraData, iRespTOUT)
	End Function

	''' <summary>
	''' Synchronized, so building and registering a frame never overlaps the timer tick or the other
	''' synchronized table methods of this instance.
	''' </summary>
	<MethodImpl(MethodImplOptions.Synchronized)>
	Private Function SendTrama_Basic(uiAppId As Byte, uiNodeId As Byte, sData As String, sExtraData As String, iRespTOUT As Byte) As Byte
		Dim sDestNode As String, sLen As String, sTrama As String, sETB As String
		Dim iPosReb As Integer, uiRet As Byte

		' Any runtime error returns 255.
		On Error GoTo SendTrama_Basic_Error
		If Not m_oTCPServer.IsReady() And Not m_oUDPSocket.IsOpen() And Not m_oSerialCom.IsOpen() Then
			Return 1
		End If

		' App 1, node 5 gives Hex(261) = "105", padded to "0105". With data "AB" the length field
		' is Hex(3) = "03", counting the label byte, so the frame reads "0105F803" followed by the
		' label and "4142". The length field keeps only its last two hex digits.
		sDestNode = Right("0000" & Hex(uiAppId * 256 + uiNodeId), 4)
		sLen = Right("00" & Hex(Len(sData) + 1), 2)
		sTrama = sDestNode & "F8" & sLen & GetNewEtiq()
		sTrama = sTrama & KLib.Bin2Hex(sData)

		sETB = ""
		If sExtraData <> "" Then
			' Extra data is sent as a four-hex-digit byte count followed by its hex text.
			sETB = sETB & Right("0000" & Hex(Len(sExtraData)), 4)
			sETB = sETB & KLib.Bin2Hex(sExtraData)
		End If

		' A slot index of 0 means either a frame to this node is still pending or the table is
		' full; both return 10, so only one unanswered frame per node is allowed.
		iPosReb = IniCtrlEnvTrama(uiAppId, uiNodeId, sTrama, sETB, iRespTOUT)
		If iPosReb <> 0 Then
			uiRet = EnviaTrama(uiAppId, uiNodeId, sTrama, sETB)
			' 240 means the TCP server took the frame, so the entry switches to the TCP retry
			' count and timeout. For other results the entry stays pending and the timer retries
			' it.
			If uiRet = 240 Then
				cCtrlEnvTrama(iPosReb).uiNumRetry = m_iKSPTCP_RetryNum
				cCtrlEnvTrama(iPosReb).uiTimeOut = m_iKSPTCP_RetryTOut
				cCtrlEnvTrama(iPosReb).uiRespTOUT = cCtrlEnvTrama(iPosReb).uiTimeOut
				If iRespTOUT <> 255 Then cCtrlEnvTrama(iPosReb).uiRespTOUT = iRespTOUT
				Return 0
			Else
				Return uiRet
			End If
		Else
			Return 10
		End If

SendTrama_Basic_Error:
		SendTrama_Basic = 255
	End Function

	''' <summary>
	''' Sends the caller's text after the two-digit app and node ids, with no label, no table entry
	''' and no retries. Returns 1 with no transport open and 255 on any error.
	''' </summary>
	Public Function SendTramaProg(uiAppId As Byte, uiNodeId As Byte, sData As String) As Byte
		Dim sTrama As String

		On Error GoTo SendTramaProg_Error
		If Not m_oTCPServer.IsReady() And Not m_oUDPSocket.IsOpen() And Not m_oSerialCom.IsOpen() Then
			Return 1
		End If

		sTrama = KLib.Hex2(uiAppId)
		sTrama = sTrama & KLib.Hex2(uiNodeId)
		sTrama = sTrama & sData
		SendTramaProg = EnviaTrama(uiAppId, uiNodeId, sTrama, "")
		Exit Function

SendTramaProg_Error:
		SendTramaProg = 255
	End Function

	''' <summary>
	''' Tries the TCP server first and returns 240 when an identified client took the frame.
	''' Otherwise UDP is used if open, else the serial port. Returns 1 when nothing sends it.
	''' </summary>
	Private Function EnviaTrama(uiAppId As Byte, uiNodeId As Byte, sTrama As String, sETB As String) As Byte
		Dim sTramaS As String, iNodeP As Integer

		EnviaTrama = 1

		If m_oTCPServer.IsReady() Then
			If SendTramaServerTCP(uiAppId, uiNodeId, sTrama, sETB) = 0 Then
				EnviaTrama = 240
				Exit Function
			End If
		End If

		If m_oUDPSocket.IsOpen() Then
			sTramaS = KLib.Hex2Bin(sTrama)
			' Chr(&H17) followed by "&b" reads as "172662" once the datagram is hex-encoded on
			' receipt, which is the separator RebTramaUDP looks for.
			If sETB <> "" Then sTramaS = sTramaS & Chr(&H17) & "&b" & KLib.Hex2Bin(sETB)
			iNodeP = EsNodeEsp(uiAppId, uiNodeId)
			If iNodeP <> 0 Then
				EnviaTrama = m_oUDPSocket.SendData(sTramaS, m_cListNodeNB(iNodeP).sIPAddress, m_cListNodeNB(iNodeP).iPort) : Exit Function
			Else
				' An unregistered node still gets a send, with an empty address and port 0,
				' leaving the outcome to UDPClient.
				EnviaTrama = m_oUDPSocket.SendData(sTramaS, "", 0) : Exit Function
			End If

		ElseIf m_oSerialCom.IsOpen() Then
			' Serial frames stay as hex text, each block followed by its CalcCRC digits, separated
			' by ETB and wrapped in STX and ETX.
			sTramaS = sTrama & CalcCRC(sTrama)
			If sETB <> "" Then sTramaS = sTramaS & Chr(&H17) & sETB & CalcCRC(sETB)
			sTramaS = Chr(ITSERIE) & sTramaS & Chr(FTSERIE)
			EnviaTrama = m_oSerialCom.SendData(sTramaS) : Exit Function

		End If
	End Function

	''' <summary>
	''' Returns 250 when no identified client matches. Only the first matching client receives the
	''' frame.
	''' </summary>
	Private Function SendTramaServerTCP(uiAppId As Byte, uiNodeId As Byte, sTrama As String, sETB As String) As Byte
		Dim i As Integer, sTramaS As String

		SendTramaServerTCP = 250

		' Clients store their app id masked to six bits in RebTramaSvr, so the requested id is
		' masked the same way before comparing.
		uiAppId = uiAppId And &H3F				'Eliminam bits alts
		For i = 1 To MAX_LIST_NODE
			If m_cListClientTCP(i).bOcupat Then
				If (uiAppId = m_cListClientTCP(i).uiAppId) And (uiNodeId = m_cListClientTCP(i).uiNodeId) Then
					If sETB = "" Then
						sTramaS = Chr(ITSERIE) & sTrama & CalcCRC(sTrama) & Chr(FTSERIE)
					Else
						sTramaS = Chr(ITSERIE) & sTrama & CalcCRC(sTrama) & Chr(&H17) & sETB & CalcCRC(sETB) & Chr(FTSERIE)
					End If
					SendTramaServerTCP = m_oTCPServer.SendData(i, sTramaS)
					Exit For
				End If
			End If
		Next i
	End Function

	''' <summary>
	''' Returns the first occupied slot with both ids equal, or 0 when none matches.
	''' </summary>
	Private Function EsNodeEsp(uiAppId As Byte, uiNodeId As Byte) As Integer
		Dim i As Integer

		EsNodeEsp = 0
		i = 0
		Do While i <= MAX_LIST_NODE And EsNodeEsp = 0
			If m_cListNodeNB(i).bOcupat Then
				If (m_cListNodeNB(i).uiAppId = uiAppId) And (m_cListNodeNB(i).uiNodeId = uiNodeId) Then EsNodeEsp = i
			End If
			i = i + 1
		Loop
	End Function

	'---------------------------------------------
	'Rebuda d'un dispositiu connectat pel port COM
	'---------------------------------------------
	Private Sub m_oSerialCom_DataReceived(sData As String) Handles m_oSerialCom.DataReceived
		' A new STX drops any unfinished frame. On ETX, a buffer longer than four characters loses
		' its STX and ETX and goes to the shared parser; the CRC digits still attached are cut off
		' there by the length field. Runtime errors are ignored.
		Dim i As Integer, sChar As String

		On Error Resume Next

		For i = 1 To Len(sData)
			sChar = Mid(sData, i, 1)
			If sChar = Chr(ITSERIE) Then
				m_sRxCOM = sChar
			Else
				m_sRxCOM = m_sRxCOM & sChar
			End If

			If sChar = Chr(FTSERIE) Then
				If Len(m_sRxCOM) > 4 Then
					m_sRxCOM = Mid(m_sRxCOM, 2, Len(m_sRxCOM) - 2)
					Call RebTramaUDP(m_sRxCOM)
				End If
				m_sRxCOM = ""
			End If
		Next i
	End Sub
	''' <summary>
	''' For an incoming F8 data frame, AnsTrama and AnsTramaHex report a reply that matched a
	''' pending sent frame. OnEvent and OnEventHex report unsolicited frames, and m_bEsHex picks
	''' between the two forms.
	''' </summary>
	Public Event AnsTrama(uiAppId As Byte, uiNodeId As Byte, sData As String, sExtraData As String)
	Public Event AnsTramaHex(uiAppId As Byte, uiNodeId As Byte, sData As String, sExtraData As String)
	Public Event OnEvent(uiAppId As Byte, uiNodeId As Byte, sData As String, sExtraData As String)
	Public Event OnEventHex(uiAppId As Byte, uiNodeId As Byte, sData As String, sExtraData As String)
	Public Event OnTramaProg(uiAppId As Byte, uiNodeId As Byte, sData As String)

	Public Event NodeConnected(uiAppId As Byte, uiNodeId As Byte, uiCode1 As Byte, uiCode2 As Byte)
	Public Event NodeDisconnected(uiAppId As Byte, uiNodeId As Byte)
	Public Event NodeTimeOut(uiAppId As Byte, uiNodeId As Byte)

	Public Event AnsNACK(uiAppId As Byte, uiNodeId As Byte, uiCode As Byte)

	'----------------------------------------------------------------------------------
	'Rebuda d'un Port UDP
	'Nomès hem de decidir quin node és l'emissor
	'----------------------------------------------------------------------------------
	Private Sub m_oUDPSocket_DataReceived(sData As String) Handles m_oUDPSocket.DataReceived
		' Hex-encodes the datagram so it can be parsed by the same text parser as serial frames.
		sData = KLib.Bin2Hex(sData)
		Call RebTramaUDP(sData)
	End Sub

	'----------------------------------------------------------
	'Rebuda d'una trama amb direccionament (Trama amb format HEX)
	'----------------------------------------------------------
	Private Sub RebTramaUDP(sData As String)
		Dim iMid As Integer, iLenEx As Integer, sTrama As String, sExtraData As String

		sTrama = "" : sExtraData = ""
		' Chars 7-8 hold the length byte count. For "0105F8032A4142" it is 3, so iMid = 8 + 6 = 14
		' and the whole header, label and payload are kept while anything after them is dropped.
		iLenEx = CInt(Val("&H" & Mid(sData, 7, 2)))
		iMid = 8 + iLenEx * 2
		sTrama = Mid(sData, 1, iMid)

		If Len(sData) > iMid Then
			' Extra data is only taken after the "172662" separator: four hex digits of byte
			' count, then that many bytes as hex.
			If Mid(sData, iMid + 1, 6) = "172662" Then
				iLenEx = CInt(Val("&H" & Mid(sData, iMid + 6 + 1, 4) & "&"))
				sExtraData = Mid(sData, iMid + 6 + 4 + 1, iLenEx * 2)
			End If
		End If

		RebTrama(sTrama, sExtraData)
	End Sub

	'----------------------------------------------------------------------------------
	'NODE connectat
	'----------------------------------------------------------------------------------
	Private Sub m_oTCPServer_NodeConnected(Index As Integer) Handles m_oTCPServer.NodeConnected
		m_cListClientTCP(Index).sDataReb = ""
		m_cListClientTCP(Index).uiAppId = &HFF
		m_cListClientTCP(Index).uiNodeId = &HFF
		' A new client stays unidentified (&HFF ids) and gets m_iKSPTCP_InfoTOut ticks to send a
		' frame.
		m_cListClientTCP(Index).uiTimeOut = m_iKSPTCP_InfoTOut
		m_cListClientTCP(Index).bOcupat = True
	End Sub

	'----------------------------------------------------------------------------------
	'NODE desconectat
	'----------------------------------------------------------------------------------
	Private Sub m_oTCPServer_NodeDisconnected(Index As Integer) Handles m_oTCPServer.NodeDisconnected
		' NodeDisconnected is raised only for clients that had identified themselves; the slot is
		' then freed.
		If m_cListClientTCP(Index).uiAppId <> &HFF Then
			RaiseEvent NodeDisconnected(m_cListClientTCP(Index).uiAppId, m_cListClientTCP(Index).uiNodeId)
		End If

		m_cListClientTCP(Index).sDataReb = ""
		m_cListClientTCP(Index).uiAppId = &HFF
		m_cListClientTCP(Index).uiNodeId = &HFF
		m_cListClientTCP(Index).uiTimeOut = 0
		m_cListClientTCP(Index).bOcupat = False
	End Sub

	'-----------------------------------------------------------
	'Rebuda d'un dispositiu connectat pel servidor TCP
	'-----------------------------------------------------------
	Private Sub m_oTCPServer_NodeDataArrival(Index As Integer, Data As String) Handles m_oTCPServer.NodeDataArrival
		Dim i As Integer

		' Index 0 is ignored because client slots start at 1.
		If Index = 0 Then Exit Sub
		For i = 1 To Len(Data)
			Call OnRxCharSvr(Index, Mid(Data, i, 1))
		Next i
	End Sub

	''' <summary>
	''' Each client keeps its own buffer; STX restarts it and ETX hands over the whole frame,
	''' delimiters included, then clears it.
	''' </summary>
	Private Sub OnRxCharSvr(Index As Integer, sData As String)
		If sData = Chr(ITSERIE) Then
			m_cListClientTCP(Index).sDataReb = sData
		Else
			m_cListClientTCP(Index).sDataReb = m_cListClientTCP(Index).sDataReb & sData
			If sData = Chr(FTSERIE) Then
				Call RebTramaSvr(Index, m_cListClientTCP(Index).sDataReb)
				m_cListClientTCP(Index).sDataReb = ""
			End If
		End If
	End Sub

	Private Sub RebTramaSvr(Index As Integer, sData As String)
		Dim sTrama As String, sBlock As String, iPos As Integer, sETB As String, uiCode1 As Byte, uiCode2 As Byte

		' Frames need more than 15 characters and must start with STX and end with ETX. Junk
		' collected before an STX fails this check.
		If Len(sData) > 15 Then
			If Mid(sData, 1, 1) = Chr(ITSERIE) And Mid(sData, Len(sData), 1) = Chr(FTSERIE) Then
				' The first valid frame from a client sets its identity: with "0105" at chars 2-5,
				' app id 1 and node id 5.
				If m_cListClientTCP(Index).uiAppId = &HFF Then
					m_cListClientTCP(Index).uiAppId = CType(Val("&H" & Mid(sData, 2, 2)), Byte) And &H3F
					m_cListClientTCP(Index).uiNodeId = CType(Val("&H" & Mid(sData, 4, 2)), Byte)
					m_cListClientTCP(Index).bOcupat = True
				End If

        'La trama està ACK amb TCP
				If Mid(sData, 6, 4) = "8202" Then
					uiCode1 = CType(Val("&H" & Mid(sData, 10, 2)), Byte)
					uiCode2 = CType(Val("&H" & Mid(sData, 12, 2)), Byte)
					RaiseEvent NodeConnected(CType(Val("&H" & Mid(sData, 2, 2)), Byte), CType(Val("&H" & Mid(sData, 4, 2)), Byte), uiCode1, uiCode2)
				End If

        ' An F0 frame is answered at once with a single 0x06 character, before it is parsed.
        If Mid(sData, 6, 2) = "F0" Then m_oTCPServer.SendData(Index, Chr(&H6))

				sBlock = Chr(&H17)
				iPos = InStrRev(sData, sBlock)
				If iPos = 0 Then
					' Drops STX, the two CRC digits and ETX.
					sTrama = Mid(sData, 2, Len(sData) - 4) : sETB = ""
				Else
					' The main block ends three characters before ETB, dropping its CRC. Extra
					' data skips ETB and the four-digit count and stops before its CRC and ETX:
					' with length 30 and ETB at 20 it is chars 25-27.
					sTrama = Mid(sData, 2, iPos - 4) : sETB = Mid(sData, iPos + 5, Len(sData) - 2 - iPos - 5)
				End If

				Call RebTrama(sTrama, sETB)
			End If
		End If
	End Sub

	'----------------------------------------------------------------------------------
	'Procés de rebuda de trames de 7 bytes de capçalera
	'
	'----------------------------------------------------------------------------------
	Private Sub RebTrama(sData As String, sETB As String)
		Dim uiAppId As Byte, uiNodeId As Byte, uiIdTrama As Byte, iNumChar As Integer, sTram As String, sAck As String, sCommand As String, iRet As Integer
		Dim sDataER As String

		' Header layout: chars 1-2 app id, 3-4 node id, 5-6 command, 7-8 length, 9-10 label;
		' anything shorter than ten characters is ignored.
		If Len(sData) > 9 Then
			uiAppId = CType(Val("&h" & Mid(sData, 1, 2)), Byte)
			uiNodeId = CType(Val("&h" & Mid(sData, 3, 2)), Byte)
			uiIdTrama = CType(Val("&h" & Mid(sData, 9, 2)), Byte)
			sCommand = Mid(sData, 5, 2)
			If sCommand = "F0" Then
				sDataER = Mid(sData, 11, 2)
				' Subcode 03 is a positive acknowledgment handled by F0CtrlEnvTrama. Subcodes 02
				' and 04 end the pending frame and raise AnsNACK with the code in chars 13-14;
				' other subcodes are ignored.
				If sDataER = "03" Then
					Call F0CtrlEnvTrama(uiAppId, uiNodeId, uiIdTrama)
				ElseIf sDataER = "02" Then            '(02) 
					Call FinCtrlEnvTrama(uiAppId, uiNodeId, uiIdTrama)
					RaiseEvent AnsNACK(uiAppId, uiNodeId, CType(Val("&H" & Mid(sData, 13, 2)), Byte))
				ElseIf sDataER = "04" Then            '(04)
					Call FinCtrlEnvTrama(uiAppId, uiNodeId, uiIdTrama)
					RaiseEvent AnsNACK(uiAppId, uiNodeId, CType(Val("&H" & Mid(sData, 13, 2)), Byte))
				End If

      ElseIf sCommand = "F8" Then
				' A nonzero slot means this frame carried the label of a pending sent frame, so it
				' is treated as a reply rather than an unsolicited event.
				iRet = FinCtrlEnvTrama(uiAppId, uiNodeId, uiIdTrama)

				' The length field counts the label byte, so payload bytes = length - 1.
				iNumChar = CInt(Val("&H" & Mid(sData, 7, 2)) - 1)
				sTram = KLib.Hex2Bin(Mid(sData, 11, iNumChar * 2))

				' For "0105F8032A..." the acknowledgment is "0105F0032A0300". It is sent even for
				' repeats, so the sender stops retrying.
				sAck = Mid(sData, 1, 4) & "F003" & Mid(sData, 9, 2) & "0300"
				Call EnviaTrama(uiAppId, uiNodeId, sAck, "")

        ' Only the first copy of a frame (same ids, label and payload within the record lifetime)
        ' raises an event.
        If IniCtrlRebTrama(uiAppId, uiNodeId, uiIdTrama, sTram) = 0 Then
          If iRet = 0 Then                  'L'etiqueta de la trama no es la anterior
            If Not m_bEsHex Then
                            RaiseEvent OnEvent(uiAppId, uiNodeId, sTram, KLib.Hex2Bin(sETB))
            Else
              RaiseEvent OnEventHex(uiAppId, uiNodeId, KLib.Bin2Hex(sTram), sETB)
            End If
          Else
            If Not m_bEsHex Then
              RaiseEvent AnsTrama(uiAppId, uiNodeId, sTram, KLib.Hex2Bin(sETB))
            Else
              RaiseEvent AnsTramaHex(uiAppId, uiNodeId, KLib.Bin2Hex(sTram), sETB)
            End If
          End If
        End If
      Else
				' Any other command goes out raw from the command characters onward.
				RaiseEvent OnTramaProg(uiAppId, uiNodeId, Mid(sData, 5))
			End If
		End If
	End Sub

	'---------------------------------
	'Funció que retorna la nova etiqueta
	'---------------------------------
	Private Function GetNewEtiq() As String
		' Labels cycle 0 to 126: 126 becomes 0, so they repeat every 127 frames.
		m_iNumTrama = (m_iNumTrama + 1) Mod &H7F
		GetNewEtiq = Right("00" & Hex(m_iNumTrama), 2)
	End Function

	'---------------------------------
	'Càlcul del CRC
	'---------------------------------
	Private Function CalcCRC(sTrama As String) As String
		' Sum of character codes modulo 256, computed over the hex text, not the bytes. For
		' "0105": 48+49+48+53 = 198, giving "C6".
		Dim i As Integer, iCRC As Integer

		For i = 1 To Len(sTrama)
			iCRC = (iCRC + Asc(Mid(sTrama, i, 1))) Mod 256
		Next i
		CalcCRC = Right("00" & Hex(iCRC), 2)
	End Function

	'--------------------------------------
	'Funció d'inicialització de la trama
	'--------------------------------------
	Private Function IniCtrlEnvTrama(uiAppId As Byte, uiNodeId As Byte, sTrama As String, sETB As String, iRespTOUT As Byte) As Integer
		' Returns 0 when a frame to the same node is still pending or no slot is free; otherwise
		' the lowest free slot. The label is read back from chars 9-10 of the frame. UDP retry
		' values are set here and replaced by SendTrama_Basic when TCP sent the frame.
		Dim i As Integer

		IniCtrlEnvTrama = 0
		For i = 1 To MAX_CTRL_TRAMA
			If cCtrlEnvTrama(i).bOcupat Then
				If cCtrlEnvTrama(i).uiAppId = uiAppId And cCtrlEnvTrama(i).uiNodeId = uiNodeId Then Exit Function
			End If
		Next i
		m_oSemaphore.WaitOne()
		i = 0
		Do
			i = i + 1
			If Not cCtrlEnvTrama(i).bOcupat Then
				cCtrlEnvTrama(i).sTrama = sTrama
				cCtrlEnvTrama(i).sETB = sETB
				cCtrlEnvTrama(i).uiAppId = uiAppId
				cCtrlEnvTrama(i).uiNodeId = uiNodeId
				cCtrlEnvTrama(i).uiIdTrama = CType(Val("&h" & Mid(sTrama, 9, 2)), Byte)
				cCtrlEnvTrama(i).uiNumRetry = m_iKSPUDP_RetryNum
				cCtrlEnvTrama(i).uiTimeOut = m_iKSPUDP_RetryTOut
        cCtrlEnvTrama(i).uiRespTOUT = cCtrlEnvTrama(i).uiTimeOut
        ' 255 means "no response timeout given", so the retry timeout is used instead.
        If iRespTOUT <> 255 Then cCtrlEnvTrama(i).uiRespTOUT = iRespTOUT
        IniCtrlEnvTrama = i
        cCtrlEnvTrama(i).bOcupat = True
      End If
		Loop While i < MAX_CTRL_TRAMA And IniCtrlEnvTrama = 0
		m_oSemaphore.Release()
	End Function

	'-----------------------------------------------------------------
	'Funció que finalitza una trama amb resultat ER03 o ACK AUTO
	'-----------------------------------------------------------------
	<MethodImpl(MethodImplOptions.Synchronized)>
	Private Sub F0CtrlEnvTrama(uiAppId As Byte, uiNodeId As Byte, uiIdTrama As Byte)
		' After a positive acknowledgment, a nonzero response timeout keeps the entry pending for
		' that many ticks, waiting for the F8 reply. For example, 50 waits 5 s. Zero ends it here.
		Dim i As Integer

		For i = 1 To MAX_CTRL_TRAMA
			If cCtrlEnvTrama(i).bOcupat Then
				If cCtrlEnvTrama(i).uiAppId = uiAppId And cCtrlEnvTrama(i).uiNodeId = uiNodeId Then
					If cCtrlEnvTrama(i).uiIdTrama = uiIdTrama Then
            If cCtrlEnvTrama(i).uiRespTOUT <> 0 Then
              cCtrlEnvTrama(i).uiTimeOut = cCtrlEnvTrama(i).uiRespTOUT
            Else
              cCtrlEnvTrama(i).bOcupat = False
            End If
          End If
				End If
			End If
		Next i
	End Sub

	'----------------------------------------------------------------------
	'Funció que finalitza una trama amb resultat diferent ER03, ER04, ACK AUTO (14)
	'----------------------------------------------------------------------
	<MethodImpl(MethodImplOptions.Synchronized)>
	Private Function FinCtrlEnvTrama(uiAppId As Byte, uiNodeId As Byte, uiIdTrama As Byte) As Integer
		' Frees every pending entry with the same ids and label and returns the last slot freed,
		' or 0 when none matched.
		Dim i As Integer

		FinCtrlEnvTrama = 0
		For i = 1 To MAX_CTRL_TRAMA
			If cCtrlEnvTrama(i).bOcupat Then
				If cCtrlEnvTrama(i).uiAppId = uiAppId And cCtrlEnvTrama(i).uiNodeId = uiNodeId Then
					If cCtrlEnvTrama(i).uiIdTrama = uiIdTrama Then
						cCtrlEnvTrama(i).bOcupat = False
						FinCtrlEnvTrama = i
					End If
				End If
			End If
		Next i
	End Function

	'-------------------------------------------------------------------
	'Funció d'inicialització de la trama reben
	'-------------------------------------------------------------------
	<MethodImpl(MethodImplOptions.Synchronized)>
	Private Function IniCtrlRebTrama(uiAppId As Byte, uiNodeId As Byte, uiIdTrama As Byte, sTrama As String) As Byte
		' Returns 0 when the frame is new and recorded, and 10 for a repeat or a full table. A
		' repeat also restarts its lifetime.
		Dim i As Integer

		IniCtrlRebTrama = 10
		For i = 1 To MAX_CTRL_TRAMA
			If cCtrlRebTrama(i).bOcupat Then
				If cCtrlRebTrama(i).uiAppId = uiAppId And cCtrlRebTrama(i).uiNodeId = uiNodeId Then
					If cCtrlRebTrama(i).uiIdTrama = uiIdTrama Then
            If cCtrlRebTrama(i).sTrama = sTrama Then
              cCtrlRebTrama(i).uiTimeOut = m_iKSP_RebTOut
              Exit Function
            End If
          End If
				End If
			End If
		Next i
		i = 0
		Do
			i = i + 1
			If Not cCtrlRebTrama(i).bOcupat Then
				cCtrlRebTrama(i).sTrama = sTrama
				cCtrlRebTrama(i).uiAppId = uiAppId
				cCtrlRebTrama(i).uiNodeId = uiNodeId
				cCtrlRebTrama(i).uiIdTrama = uiIdTrama
				cCtrlRebTrama(i).uiNumRetry = 0
				cCtrlRebTrama(i).uiTimeOut = m_iKSP_RebTOut
				cCtrlRebTrama(i).bOcupat = True
				IniCtrlRebTrama = 0
			End If
		Loop While i < MAX_CTRL_TRAMA And IniCtrlRebTrama = 10
	End Function

	'Quan es tanca un port de comunicacions
	<MethodImpl(MethodImplOptions.Synchronized)>
	Private Sub CtrlTramaReset()
		' Called by ClosePort; sETB and uiRespTOUT are left as they are, but freed slots are fully
		' rewritten when reused.
		Call CtrlEnvTramaReset()
		Call CtrlRebTramaReset()
	End Sub

	'S'ha tancat el port de comuniacions d'enviaments
	'Netejam tota la COLA
	Private Sub CtrlEnvTramaReset()
		Dim i As Integer

		For i = 1 To MAX_CTRL_TRAMA
			cCtrlEnvTrama(i).bOcupat = False
			cCtrlEnvTrama(i).sTrama = ""            '30/10/2012
			cCtrlEnvTrama(i).uiAppId = 0
			cCtrlEnvTrama(i).uiNodeId = 0
			cCtrlEnvTrama(i).uiIdTrama = 0
			cCtrlEnvTrama(i).uiNumRetry = 0
			cCtrlEnvTrama(i).uiTimeOut = 0
		Next i
	End Sub

    Private Sub CtrlRebTramaReset()
        Dim i As Integer

        For i = 1 To MAX_CTRL_TRAMA
            cCtrlRebTrama(i).bOcupat = False
            cCtrlRebTrama(i).sTrama = ""            '30/10/2012
            cCtrlRebTrama(i).uiAppId = 0
            cCtrlRebTrama(i).uiNodeId = 0
            cCtrlRebTrama(i).uiIdTrama = 0
            cCtrlRebTrama(i).uiNumRetry = 0
            cCtrlRebTrama(i).uiTimeOut = 0
        Next i
    End Sub

    '-----------------------------------------------------------------------------
    'Control de que el temps de resposta no excedeixi el temps de resposta
    'Aquest temps serà de 2 minuts, si se supera s'informarà de connexió
    'Es dona per perduda la connexió
    '-----------------------------------------------------------------------------
    Private Sub CtrlEnvTramaTime()
        ' With the UDP defaults (3 tries, 7 ticks) a frame is resent after 0.7 s and 1.4 s, and
        ' NodeTimeOut fires at 2.1 s. With the TCP default of 1 try, the first expiry raises
        ' NodeTimeOut with no resend. The resend reuses the same label, so the receiver's repeat
        ' filter recognises it.
        Dim i As Integer

        For i = 1 To MAX_CTRL_TRAMA
            If cCtrlEnvTrama(i).bOcupat Then
                cCtrlEnvTrama(i).uiTimeOut -= 1
                If cCtrlEnvTrama(i).uiTimeOut = 0 Then
                    ' Frames to node &HFF, or to node 0 with a nonzero app id, are dropped on
                    ' expiry without retry or event.
                    If cCtrlEnvTrama(i).uiNodeId = &HFF Or (cCtrlEnvTrama(i).uiAppId <> 0 And cCtrlEnvTrama(i).uiNodeId = 0) Then      'Trama de conexió d'un pèriferic
                        cCtrlEnvTrama(i).bOcupat = False
                    Else
                        cCtrlEnvTrama(i).uiNumRetry -= 1
                        If cCtrlEnvTrama(i).uiNumRetry = 0 Then
                            cCtrlEnvTrama(i).bOcupat = False
                            ' Raised on the timer's thread-pool thread, since the timer has no
                            ' synchronizing object.
                            RaiseEvent NodeTimeOut(cCtrlEnvTrama(i).uiAppId, cCtrlEnvTrama(i).uiNodeId)
                        Else
                            cCtrlEnvTrama(i).uiTimeOut = m_iKSPUDP_RetryTOut
                            If EnviaTrama(cCtrlEnvTrama(i).uiAppId, cCtrlEnvTrama(i).uiNodeId, cCtrlEnvTrama(i).sTrama, cCtrlEnvTrama(i).sETB) = 240 Then cCtrlEnvTrama(i).uiTimeOut = m_iKSPTCP_RetryTOut
                        End If
                    End If
                End If
            End If
        Next i
    End Sub

    '----------------------------------------------------------------------------
    'Esborram d'una trama rebuda si supera el seu temps de vida
    '----------------------------------------------------------------------------
    Private Sub CtrlRebTramaTime()
        ' A received-frame record is freed m_iKSP_RebTOut ticks after it was last seen; after that
        ' the same frame counts as new.
        Dim i As Integer

        For i = 1 To MAX_CTRL_TRAMA
            If cCtrlRebTrama(i).bOcupat Then
                cCtrlRebTrama(i).uiTimeOut -= 1
                If cCtrlRebTrama(i).uiTimeOut = 0 Then cCtrlRebTrama(i).bOcupat = False
            End If
        Next i
    End Sub

    ''' <summary>
    ''' The identification countdown runs only while nonzero and is not reloaded. A client still
    ''' unidentified when it reaches zero is sent the fixed frame below once.
    ''' </summary>
    Private Sub CtrlClientsTCP()
        Dim i As Integer, sTrama As String

        For i = 1 To MAX_LIST_NODE
            If m_cListClientTCP(i).bOcupat And m_cListClientTCP(i).uiTimeOut <> 0 Then
                m_cListClientTCP(i).uiTimeOut -= 1
                If m_cListClientTCP(i).uiTimeOut = 0 Then
                    'Hem de tancar el client TCP perquè no ha enviat trama d'identificació
                    If m_cListClientTCP(i).uiAppId = &HFF And m_cListClientTCP(i).uiNodeId = &HFF Then
                        sTrama = "0BFF0200"
                        sTrama = Chr(ITSERIE) & sTrama & CalcCRC(sTrama) & Chr(FTSERIE)
                        m_oTCPServer.SendData(i, sTrama)
                    End If
                End If
            End If
        Next i
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Private Sub m_oTimer_Elapsed(sender As Object, e As ElapsedEventArgs) Handles m_oTimer.Elapsed
        ' Timeouts are frozen while no transport is open. Being synchronized, a tick cannot
        ' interleave with SendTrama_Basic on this instance.
        If m_oSerialCom.IsOpen() Or m_oUDPSocket.IsOpen() Or m_oTCPServer.IsReady Then
            Call CtrlRebTramaTime()
            Call CtrlEnvTramaTime()
            Call CtrlClientsTCP()
        End If
    End Sub
End Class
