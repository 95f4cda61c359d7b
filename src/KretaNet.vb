Option Explicit On

Public NotInheritable Class KretaNet

#Region "CONSTANTES Y VARIABLES PRIVADAS"
	'********************************************************
	'*						CONSTANTES	                    *
	'********************************************************
	
	'CTL VERSIONs
	Private Const strCTLVER As String="VER 1.00"
		
	Private Const FIFO_NUM_NODE As Integer= 1       'Numero FIFOs = 1 Nodo (Kreta)
	Private Const FIFO_NUM_COMMAND As Integer= 20   'Tamaño Fifo por nodo
	''' <summary>
	''' Index of the single FIFO created with FIFO_NUM_NODE = 1.
	''' </summary>
	Private Const NUM_NODE As Integer= 0            'No nodo (aunque en la configuracion sena le se renombra a 1)
	'--tiempos de retardo y veces de proceso	
	Private Const PAR_RETDEL_NUM As Integer= 3       'veces de retardo
	Private Const PAR_RETRY_COM_NUM As Integer= 3    'veces de proceso
	Private Const PAR_RETRY_TCP_NUM As Integer= 1    'veces de proceso
    Private Const PAR_RETRY_UDP_NUM As Integer = 3    'veces de proceso
	''' <summary>
	''' Timeouts are in tenths of a second, so 10 means one second.
	''' </summary>
	Private Const PAR_RETRY_COM_TOUT As Integer= 10  'tout (en decimas de seg)
	Private Const PAR_RETRY_TCP_TOUT As Integer= 10  'tout (en decimas de seg)
	Private Const PAR_RETRY_UDP_TOUT As Integer= 7   'tout (en decimas de seg)

	Private WithEvents m_oTimer            As System.Timers.Timer	
	Private WithEvents m_oSerialCom        As SerialCom				'Socket serie
	Private WithEvents m_oClientTCP        As TCPClient                'Socket TCP
    Private WithEvents m_oClientUDP        As UDPClient                'Socket UDP
	Private WithEvents m_oComKSP           As KSP					'Capa de comunicacion KSP
	Private WithEvents m_oDataFIFO         As DataFIFO				'Fifo para el envio de comandos

	'********************************************************
	'*						 CONSTANTES Tramas	            *
	'*				               ASCII                    *
	'********************************************************
	Const XON         As Byte= 17 'CTL-Q
	Const XOFF        As Byte= 19 'CTL-S
	Const ITSERIE     As Byte= 2  'STX inicio de TRAMA_SERIE
	Const FTSERIE     As Byte= 3  'ETX FIN TRAMA_SERIE
	Const CHAR_ETB    As Byte= 23 'Elemento de transmision

	Const TMAXARG     As Integer= 830            'Tamaño maximo de los argumentos
	Const FPTX1_MAXOUTDATA As Integer= TMAXARG 'tamaño maximo de un enpaquetado TCP/IP

    '********************************************************
    '*                            Hardware                  *
    '********************************************************
    Const NOHARD       As Byte = 0
    Const HARD_KRETA   As Byte = 1

    '********************************************************
    '*                            DUMPs                     *
    '********************************************************
    Const NONE         As Byte = 0
    Const GCR          As Byte = 1
    Const ESP          As Byte = 2


    Private m_sRxCOM As String
    Private m_sRxTCP As String
	Private blnRxTrace1 As Boolean	

	'********************************************************
	'*						VARIABLES	                    *
	'********************************************************

    'Numero de puertos utilizados
    Private m_iPortType As Byte
    Private m_iPortNum As Byte
    Private m_iAuxTOut As Integer


    Private Const PORT_NONE    As Byte = 0
    Private Const PORT_COM     As Byte = 1
    Private Const PORT_TCP     As Byte = 2
    Private Const PORT_UDP     As Byte = 3

    '********************************************************
    '*                          Nodos	                    *
    '********************************************************
	'NOTA:Para el envio nuevo
	Dim arrNode   As ParamNode
#End Region

	'EVENTOS PUBLICOS
    Public Event AnsSendGCR(ByVal sGCR As String, ByVal sETB As String, ByVal iLabel As Byte)
    Public Event OnSendGCR(ByVal sGCR As String, ByVal sETB As String)

	Public Event AnsTimeOut(ByVal iLabel As Byte)
	Public Event AnsError(ByVal iLabel As Byte)
	Public Event NodeTimeOut(ByVal iLabel As Byte)

    Public Event TCPClose()
    Public Event TCPError(ByVal Number As Integer, ByVal Description As String)

#Region "INTERFAZ PUBLICA"
    Public Sub New()
        MyBase.New()

        'Creamos el objeto DataFIFO
        m_oDataFIFO = New DataFIFO(FIFO_NUM_NODE, FIFO_NUM_COMMAND)
        'Cargamos los valores por defecto
        m_oDataFIFO.m_iParRetDelNum = PAR_RETDEL_NUM
        m_oDataFIFO.m_iParRetryNum = PAR_RETRY_COM_NUM
        m_oDataFIFO.m_iParRetryTOut = PAR_RETRY_COM_TOUT

        m_iPortType = PORT_NONE
        'Inicializ variables
        m_sRxCOM = ""
        m_sRxTCP = ""
        'Creamos el timer
        m_oTimer = New System.Timers.Timer()
        ' The 100 ms tick matches the tenths-of-a-second units of the retry timeouts.
        ' System.Timers.Timer raises Elapsed on a thread-pool thread.
        m_oTimer.Interval = 100 'fuerza 100 ms
        m_oTimer.Enabled = True
    End Sub

    Public Function GetVersion() As String
        GetVersion = strCTLVER
    End Function

    ''' <summary>
    ''' Returns 0 when the parameter name is known and 6 otherwise. Names must match one of the
    ''' three strings.
    ''' </summary>
    Public Function SetConfigOCX(ByVal sParam As String, ByVal iValue As Integer) As Byte
        Select Case sParam
            Case "PAR_RETDEL_NUM"
                    m_oDataFIFO.m_iParRetDelNum = iValue
            Case "PAR_RETRY_NUM"
                    m_oDataFIFO.m_iParRetryNum = iValue
            Case "PAR_RETRY_TOUT"
                    m_oDataFIFO.m_iParRetryTOut = iValue

            Case Else
                Return 6
        End Select
        Return 0
    End Function

	'---------------------------------------------------------------
	' Procedimiento	: OpenPort
	' Proposito		: Abrir en redundancia pasiva
	' Entradas		: puerto local y remoto
	' Modifica		: 08/01/2003 
	'---------------------------------------------------------------
    Private Function OpenPort(ByVal PortNo As Byte, ByVal TCPaddress As String, ByVal TCPshocket As Integer, Optional ByVal TCPshocketLocal As Integer = 0) As Byte
        ' A port number of PORT_NONE (0) selects the TCP link, and any other value selects that
        ' serial port.
        If PortNo <> PORT_NONE Then
            Return OpenPortCom(PortNo)
        Else
            Return OpenPortRem(TCPaddress, TCPshocket, TCPshocketLocal)
        End If
    End Function

	'---------------------------------------------------------------
	' Procedimiento	Close: ClosePort
	' Proposito		: Cerrar el puerto
	' Entradas		:
	' Modifica		: 06/05/2003 
	'---------------------------------------------------------------
    Public Function ClosePort() As Byte
        Dim ret As Byte = 0
        Select Case m_iPortType
            Case PORT_COM
                ret = ClosePortCom()
            Case PORT_TCP
                ret = ClosePortRem()
            Case PORT_UDP
                ret = ClosePortUDP()
        End Select
        ' Always resets both fields, and returns 0 when nothing was open.
        m_iPortNum = PORT_NONE
        m_iPortType = PORT_NONE
        Return ret
    End Function

	'---------------------------------------------------------------
	' Procedimiento	: OpenPortCom
	' Proposito		: Inicializar el puerto de configuracion
	' Entradas		: Numpuerto  0->COM1 1->COM2
	'				  Param :  19200,n,8,1
	' Modifica		: 31/05/2001 
    '---------------------------------------------------------------
    Public Function OpenPortCom(ByVal iPortNo As Byte, Optional ByVal sParam As String = "19200,n,8,1") As Byte
        ' 251 means a port is already open, and 252 means a bad port number.
        If Not (m_oSerialCom Is Nothing) Then
            OpenPortCom = 251
            Exit Function
        End If
        'Comprobamos que ningun puerto este abierto
        If m_iPortType <> PORT_NONE Then
            OpenPortCom = 251
            Exit Function
        End If
        'Comprobamos el numero del puerto
        If iPortNo > 255 Then
            OpenPortCom = 252
            Exit Function
        End If
        'Comprobamos el numero del puerto
        If iPortNo < 1 Then
            OpenPortCom = 252
            Exit Function
        End If 
        'Actualizamos el TOUT y RETRY
        m_oDataFIFO.m_iParRetryTOut = PAR_RETRY_COM_TOUT
        m_oDataFIFO.m_iParRetryNum = PAR_RETRY_COM_NUM
        'Abrimos Conexion
        m_oSerialCom = New SerialCom
        OpenPortCom = m_oSerialCom.Connect(CStr(iPortNo) & "," & sParam)
        'Damos el pais de conexion
        m_iPortType = PORT_COM
        m_iPortNum = iPortNo
        If OpenPortCom <> 0 Then
            ClosePortCom()
        End If
    End Function

	'---------------------------------------------------------------
	' Procedimiento	: ClosePortCom
	' Proposito		: cerrar los dos puertos de comunicaciones
	' Entradas		:
	' Modifica		: 20/06/2001 
	'---------------------------------------------------------------
	Private Function ClosePortCom() As Byte
		ClosePortCom=m_oSerialCom.DisConnect()
		m_oSerialCom=nothing
		m_iPortType= PORT_NONE
		m_iPortNum= PORT_NONE
	End Function

	'---------------------------------------------------------------
	' Procedimiento	: OpenPortTCP
	' Proposito		: abrir el puerto
	' Entradas		:
	' Modifica		: 08/01/2003 
	'---------------------------------------------------------------
	Public Function OpenPortTCP(ByVal sAddress As String, Optional ByVal iRemotePort As Integer = 1001, Optional ByVal iLocalPort As Integer = 0) As Byte
		OpenPortTCP = OpenPortRem(sAddress, iRemotePort, iLocalPort)
	End Function

	'---------------------------------------------------------------
	' Procedimiento	: OpenPortRem
	' Proposito		: abrir el puerto
	' Entradas		:
	' Modifica		: 13/04/2004 
	'---------------------------------------------------------------
    Private Function OpenPortRem(ByVal sAddress As String, Optional ByVal iRemotePort As Integer = 1001, Optional ByVal iLocalPort As Integer = 0) As Byte
        Dim ret As Byte 
		'----Comprobamos que el puerto no este abierto
        If Not (m_oClientTCP Is Nothing) Then
            OpenPortRem = 251
            Exit Function
        End If
        'Comprobamos que ningun puerto este abierto
        If m_iPortType <> PORT_NONE Then
            OpenPortRem = 251
            Exit Function
        End If
        'Actualizamos el TOUT y RETRY
        m_oDataFIFO.m_iParRetryTOut = PAR_RETRY_TCP_TOUT
        m_oDataFIFO.m_iParRetryNum = PAR_RETRY_TCP_NUM
        'Abrimos Conexion
        m_oClientTCP = New TCPClient
        m_oClientTCP.Disconnect()
        ret = m_oClientTCP.Connect(sAddress, iRemotePort, iLocalPort)
        'Damos el pais de conexion
        m_iPortType = PORT_TCP
        If ret <> 0 Then
            ClosePortRem()
        End If
        Return ret
    End Function

	'---------------------------------------------------------------
	' Procedimiento	: CloseComRem
	' Proposito		: cerrar los dos puertos de comunicaciones
	' Entradas		:
	' Modifica		: 13/04/04
	'---------------------------------------------------------------
	Private Function ClosePortRem() As Byte
        ClosePortRem = m_oClientTCP.Disconnect()
		m_oClientTCP=nothing
        m_iPortType = PORT_NONE
	End Function

	'---------------------------------------------------------------
	' Procedimiento	: OpenPortUDP
	' Proposito		: abrir el puerto
	' Entradas		:
	' Modifica		: 31/05/2001 
	'---------------------------------------------------------------
    Public Function OpenPortUDP(ByVal sAddress As String, Optional ByVal iRemotePort As Integer = 5500, Optional ByVal iLocalPort As Integer = 5501) As Byte
        Dim ret As Byte
        '----Comprobamos que el puerto no este abierto
        If Not (m_oClientUDP Is Nothing) Then
            OpenPortUDP = 251
            Exit Function
        End If
        'Comprobamos que ningun puerto este abierto
        If m_iPortType <> PORT_NONE Then
            OpenPortUDP = 251
            Exit Function
        End If
        'Actualizamos el TOUT y RETRY
        m_oDataFIFO.m_iParRetryTOut = PAR_RETRY_UDP_TOUT
        m_oDataFIFO.m_iParRetryNum = PAR_RETRY_UDP_NUM
        'Abrimos Conexion
        m_oClientUDP = New UDPClient
        m_oClientUDP.Disconnect()
        ret = m_oClientUDP.Connect(sAddress, iRemotePort, iLocalPort)
        'Damos el pais de conexion
        m_iPortType = PORT_UDP
        If ret <> 0 Then
            ClosePortUDP()
        End If
        Return ret
    End Function

	'---------------------------------------------------------------
	' Procedimiento	: CloseComRem
	' Proposito		: cerrar los dos puertos de comunicaciones
	' Entradas		:
	' Modifica		: 13/04/04
	'---------------------------------------------------------------
	Private Function ClosePortUDP() As Byte
        ClosePortUDP = m_oClientUDP.Disconnect()
		m_oClientUDP=nothing
        m_iPortType = PORT_NONE
	End Function
#End Region

#Region "ACCION PRIVADAS"

    'Funciones Privadas
	' Envios
	'--------
	' Funciones de salida:
	'		GCR
	'****GCR
	'		SetUpKreta -> Subrutina que deja conectado un nodo kreta          Verificada

	'****FUNCIONES DE CONTROL
	' SetUpKreta      -> Subrutina que deja conectado un nodo kreta


	Public Function SetUpKreta() As Byte
        ' Must be called after a port is opened. Until then SendGCR returns 2, because the
        ' hardware type is still NOHARD.
        If m_iPortType = PORT_NONE Then
            Return 1
        End If
		arrNode.bytHard = HARD_KRETA
		Return 0
	End Function

	Public Function SendGCR(ByVal sGCR As String,Optional ByVal sETB As String = "",Optional ByRef  iLabel As Byte = 0, Optional ByVal iTimeOut As Integer=255) As Byte
        ' Returns 1 with no port open, 2 before SetUpKreta, 3 for an unknown hardware type, and
        ' otherwise the GCR_Send result.
        If m_iPortType = PORT_NONE Then
            Return 1
        End If
        Select Case arrNode.bytHard
			Case NOHARD
				Return 2
			Case HARD_KRETA
				' CByte throws for timeouts above 255 or below 0.
				Return GCR_Send(sGCR, sETB, iLabel,CByte(iTimeOut))
			Case Else
				Return 3
		End Select
	End Function

	Private Sub m_oSerialCom_DataReceived(ByVal sData As String) Handles m_oSerialCom.DataReceived

		dim i    	As Integer
		dim sCar 	as string

		On Error Resume Next

		'Para las tramas que se reciben por COM
		For i = 1 To Len(sData)
			sCar= Mid$(sData, i, 1)
			' An STX always restarts the buffer, dropping any partial frame. The buffer is not
			' cleared after ETX, so the next STX is what resets it.
			If sCar = Chr(ITSERIE) Then
				'esto puede pasar si se ha perdido algun byte
				'en la transmision; si es asi, machacamos
				'cualquier trama que pudiera estar en proceso.
				'podria haber otras alternativas
				m_sRxCOM = sCar
			Else
				m_sRxCOM = m_sRxCOM & sCar
			End If

			' The ETX is appended before parsing, and SepExtraData strips it as the last
			' character.
			If sCar = Chr(FTSERIE) Then
				SepExtraData(m_sRxCOM)
			End If
		Next
	End Sub

	Private Sub m_oClientTCP_DataReceived(ByVal sData As String) Handles m_oClientTCP.DataReceived

		dim i    	as integer
		dim sCar 	as string

		'Para las tramas que se reciben por TCP
		For i = 1 To Len(sData)
			sCar= Mid$(sData, i, 1)
			' Same framing as the serial handler: STX restarts, ETX parses.
			If sCar = Chr(ITSERIE) Then
				m_sRxTCP = sCar
			Else
				m_sRxTCP = m_sRxTCP & sCar
			End If
			If sCar = Chr(FTSERIE) Then
				SepExtraData(m_sRxTCP)
			End If
		Next

	End Sub

    ''' <summary>
    ''' Clearing the client and the port type lets a later Open call succeed after the remote side
    ''' closes.
    ''' </summary>
    Private Sub m_oClientTCP_TCPClose() Handles m_oClientTCP.TCPClose
		m_oClientTCP=nothing
        m_iPortType = PORT_NONE
		RaiseEvent TCPClose()
	End Sub

	Private Sub m_oClientTCP_TCPError(ByVal Number As Integer, ByVal Description As String) Handles m_oClientTCP.TCPError
		RaiseEvent TCPError(Number, Description)
	End Sub

	Private Sub m_oClientUDP_DataReceived(ByVal sData As String) Handles m_oClientUDP.DataReceived
        ' Datagrams arriving when UDP is not the active port are ignored.
        If m_iPortType = PORT_UDP Then SepExtraData(sData)
	End Sub


	Private Sub SepExtraData(ByRef sTrama As String)

		dim sGCR         as string
		dim sETB	  	 as string
		dim iLonTrama 	 as integer
		dim iLonETB   	 as integer
		dim iLongETBpos  as integer
		dim sLongETB     as string
		dim sLongETBAux  as string
		dim sEtbGCRNew   as boolean

		If m_iPortType = PORT_COM or m_iPortType = PORT_TCP then
			sEtbGCRNew = False
			' Stream frames carry the ETB as hex text, so no ETB byte can be mistaken for STX or
			' ETX by the byte scanners. A UDP datagram is handed over whole and never scanned, so
			' raw ETB bytes follow an extra "&b" marker.
			sLongETB = Chr(CHAR_ETB)
		Else
			sEtbGCRNew = True
			sLongETB = Chr(CHAR_ETB) & "&b"
		End If

		If Len(sTrama) < 2 Then Exit Sub

		iLongETBpos = InStr(1, sTrama, sLongETB)

		If iLongETBpos = 0 Then 'no hay separador
			'Sin ETB solo Control y borramos los 2 primeros o ultimos caracteres
            sGCR = Mid(sTrama, 2, Len(sTrama) - 2)
			sETB = ""
		Else
			'Sea el protocolo que sea aqui siempre eliminamos los 2 primeros
			If iLongETBpos < 2 Then Exit Sub
	        If m_iPortType = PORT_COM or m_iPortType = PORT_TCP then
				' The ETB character is at iLongETBpos and the 4-digit length follows it, so the
				' data starts at iLongETBpos + 5. The UDP branch below also starts at +5: a
				' 3-character marker plus a 2-byte length.
				iLonTrama = iLongETBpos + Len(sLongETB) + 4
				sLongETBAux = Mid$(sTrama, iLongETBpos + Len(sLongETB), 4)
				' The four hex digits give a byte count, and each byte takes two hex characters.
				' For example, "000A" gives 10 bytes, so 20 characters are read. Any CRC and ETX
				' after them fall outside the slice.
				iLonETB =CInt(Val("&H" & sLongETBAux) * 2)
			Else
				iLonTrama = iLongETBpos + Len(sLongETB) + 2
				sLongETBAux = Bin2Hex(Mid$(sTrama, iLongETBpos + Len(sLongETB), 2))
				iLonETB =CInt(Val("&H" & sLongETBAux))
			End If
			If iLonETB < 0 Then Exit Sub
            ' The GCR is everything between the leading STX and the ETB marker.
            sGCR = Mid$(sTrama, 2, iLongETBpos - 2)
            sETB = Mid$(sTrama, iLonTrama, iLonETB)
		       	' Stream ETB data arrives as hex and is turned back into binary before being
		       	' reported.
		       	If Not sEtbGCRNew Then sETB = Hex2Bin(sETB)
		End If
		RebTrama(sGCR, sETB)
	End Sub

	Private Sub RebTrama(ByRef sGCR As String, ByRef sETB As String)
		Select Case arrNode.bytHard
			Case HARD_KRETA
				GCR_Event(sGCR, sETB)
		End Select
	End Sub

	Private Function GeneraTrama(ByVal sGCR As String, ByVal sETB As String) As String
		Dim sETBAux As String
		Dim sLonETB As String
		Dim iLonETB As Integer

		Dim strCRC As String

		On Error Resume Next
		GeneraTrama  = ""
		sETBAux = ""
		' An empty ETB sends a plain STX, GCR, ETX frame with no length field.
		If sETB = "" Then
			GeneraTrama = Chr(ITSERIE) & sGCR & Chr(FTSERIE)
		Else
			If m_iPortType = PORT_COM or m_iPortType = PORT_TCP then
				sETBAux = Bin2Hex(sETB)
				iLonETB =CInt((Len(sETBAux) / 2))
				sLonETB =Hex4(iLonETB)
				' The CRC covers the 4-digit length plus the hex data, not the GCR. The receiver
				' reads the length field as exactly four hex digits.
				strCRC=ETB_CalcCRC(sLonETB & sETBAux)
				GeneraTrama = Chr(ITSERIE) & sGCR & Chr(CHAR_ETB) & sLonETB & sETBAux & strCRC & Chr(FTSERIE)
			Else
				sETBAux = sETB
				iLonETB = Len(sETBAux)
				' For UDP the length is sent as two raw bytes, and the ETB itself goes unencoded.
				sLonETB =Hex2Bin(Hex4(iLonETB))
                GeneraTrama = Chr(ITSERIE) & sGCR & Chr(CHAR_ETB) & "&b" & sLonETB & sETBAux & Chr(FTSERIE)
			End If
		End If
	End Function

    Private Sub EnviaTrama(ByVal strTrama As String)
        Select Case m_iPortType
            Case PORT_COM
                m_oSerialCom.SendData(strTrama)
            Case PORT_TCP
                m_oClientTCP.SendData(strTrama)
            Case PORT_UDP
                m_oClientUDP.SendData(strTrama, "", 0)
        End Select
    End Sub

	'---------------------------------------------------------------
	' Procedimiento	: GCR_Send
	' Proposito		:
	'				   contiene la rutina completa que enva una trama
	'				   de configuracion a un nodo.
    ' Entradas :            sGCR: Cadena con el GCR (550..02..24..)
	'                       sETB: Elemento de trasmision en binario
	'                       iLabel: Si soy el origen <> 0, sino = 0
	'                       iTOut: Tiempo de time out si es <> 0 o
	'                              Sin time out y espero respuesta en el interface
	' Modifica:	16/07/1998
	'---------------------------------------------------------------
	Private Function GCR_Send(ByVal sGCR As String, ByVal sETB As String, ByRef iLabel As Byte, ByVal iTOut As Byte) As Byte
		dim iNum         As Integer
		dim bRespuesta   as boolean
		Dim bytErr       As Byte

		bytErr = 0

		' Queue key for a send is the first three GCR digits plus 1100, while answers use plus
		' 1000. For example, "550..." is queued as 1650 and answered as 1550. A non-numeric prefix
		' counts as 0.
		iNum = CInt(Val(Left(sGCR, 3)) + 1100)

		bRespuesta = True
		'Para que no espere eco ni ans esta cerrado el GCR
		If iTOut = 0 Then
			bRespuesta = False
		End If
		' A zero from FIFO_IN is reported to the caller as 10.
		If (m_oDataFIFO.FIFO_IN(NUM_NODE, iNum, bRespuesta, sGCR, sETB, iLabel, iTOut) = 0) Then
			GCR_Send = 10
		Else
			GCR_Send = 0
		End If
	End Function

	'---------------------------------------------------------------
	' Procedimiento	: GCR_Event
	' Proposito		: Contiene la rutina completa que revisar el eco y
	'                 la respuesta de los ecos recepcionados
	' Entradas		: sGCR -> Codigo Gcr recepcionado
    '   sETB -> ELemento de transmision
	' Modifica		: 06/04/1999
	'---------------------------------------------------------------
	Private Function GCR_Event(ByRef sGCR As String, ByRef sETB As String) As Boolean
		Dim iNum As Integer
		Dim bCorrecto As Boolean
		Dim iLabel As Byte

		bCorrecto = False
		' Must stay 100 below the send offset in GCR_Send so that an answer matches its queued
		' request.
		iNum = CInt(Val(Left(sGCR, 3)) + 1000)

		Select Case sGCR
			Case "ERROR"
				' Text answers "ERROR" and "TIMEOUT" map to FIFO codes 254 and 255. iLabel starts
				' at 0 and is raised as FIFO_Event leaves it.
				m_oDataFIFO.FIFO_Event(NUM_NODE, 254, iLabel)
				RaiseEvent AnsError(iLabel)
				bCorrecto = True
			Case "TIMEOUT"
				m_oDataFIFO.FIFO_Event(NUM_NODE, 255, iLabel)
				RaiseEvent AnsTimeOut(iLabel)
				bCorrecto = True
			Case Else
				m_oDataFIFO.FIFO_Event(NUM_NODE, iNum, iLabel)
				RaiseEvent AnsSendGCR(sGCR, sETB, iLabel)
				bCorrecto = True
		End Select
		Return bCorrecto
	End Function

	'---------------------------------------------------------------
	' Procedimiento	: Rutina de control
	' Proposito		: Manejan los contadores de tiempo out ...
	' Entradas		: 
	' Salidas:
	' Creacion     : 06/04/1998
	' Modification :
	'---------------------------------------------------------------
	Private Sub m_oTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_oTimer.Elapsed
        On Error Resume Next

		' Counts m_iAuxTOut down one per tick and stops at zero.
		If m_iAuxTOut <> 0 then
			m_iAuxTOut = m_iAuxTOut - 1
		End If
	End Sub

#Region "ACCIONES DATAFIFO"
	Private Sub m_oDataFIFO_EnviaTrama(ByVal iNumNode As Integer, ByVal sGCR As String, ByVal sETB As String) Handles m_oDataFIFO.EnviaTrama
		Dim strTrama As String

		'Generamos la trama
		strTrama = GeneraTrama(sGCR, sETB)
		'Enviamos la transmision
		EnviaTrama(strTrama)
	End Sub

	Private Sub m_oDataFIFO_NodeTimeOut(ByVal iNumNode As Integer, ByVal iLabel As Byte) Handles m_oDataFIFO.NodeTimeOut
		RaiseEvent NodeTimeOut(iLabel)
	End Sub
#End Region

#End Region


End Class
