Imports System.IO.Ports
Public Class SerialCom
 Private Const strCTLVER = "VER 1.00"
 Private m_iMaxCharSend As Integer
 Private WithEvents m_oSerial As SerialPort

 Public Event DataReceived(ByVal sData As String)
 Public Sub New()
   m_iMaxCharSend = 250
   m_oSerial = New System.IO.Ports.SerialPort()
 End Sub
 Public Function GetVersion() As String
   GetVersion = strCTLVER
 End Function
 Public Function Connect(ByVal sParam As String) As Byte
   Dim btRet As Byte

   Try
     ' Reopening is refused with 251, so a live port never gets its settings changed underneath
     ' it.
     If m_oSerial.IsOpen Then Connect = 251 : Exit Function
     btRet = SetComConfig(sParam)
     If btRet <> 0 Then Connect = btRet : Exit Function
     m_oSerial.Handshake = Handshake.None
     m_oSerial.DtrEnable = False
     m_oSerial.RtsEnable = False
     m_oSerial.Encoding = System.Text.Encoding.Default
     m_oSerial.ReadTimeout = 500
     m_oSerial.WriteTimeout = 500
     m_oSerial.Open()
   Catch ex As System.Exception
     Connect = 253
     Exit Function
   End Try
   Connect = 0 'Tot OK
 End Function

 Public Function Disconnect() As Byte
   Try
     If m_oSerial Is Nothing Then Disconnect = 1 : Exit Function
     If m_oSerial.IsOpen = False Then Disconnect = 1 : Exit Function
     m_oSerial.Close()
   Catch ex As System.Exception
     Disconnect = 255 : Exit Function
   End Try
   Disconnect = 0 'Tot OK
 End Function

 Public Function SendData(ByVal sData As String) As Byte
   Dim iLen As Integer, i As Integer

   Try
     If m_oSerial Is Nothing Then SendData = 1 : Exit Function
     If m_oSerial.IsOpen = False Then SendData = 1 : Exit Function
     iLen = Len(sData)
     ' Text goes out in pieces of m_iMaxCharSend characters, so 600 characters become writes of
     ' 250, 250 and 100. An empty string writes nothing and returns 0.
     For i = 1 To iLen Step m_iMaxCharSend
       m_oSerial.Write(Mid$(sData, i, m_iMaxCharSend))
     Next i
   Catch ex As System.Exception
     SendData = 255 : Exit Function
   End Try
   SendData = 0 'Tot OK
 End Function

 'Retorna true si el port està obert 
 Public Function IsOpen() As Boolean
   IsOpen = m_oSerial.IsOpen
 End Function

 Private Sub m_oSerial_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles m_oSerial.DataReceived
   Dim sData As String

   On Error Resume Next
   ' SerialPort raises this on a worker thread, so DataReceived handlers do not run on the
   ' caller's thread.
   sData = m_oSerial.ReadExisting
   RaiseEvent DataReceived(sData)
 End Sub

 Private Function SetComConfig(ByVal sParam As String) As Byte
   Dim sStr1 As String, sStr2 As String
   Dim iComma1 As Integer, iComma2 As Integer, iComma3 As Integer, iComma4 As Integer

   ' If a property setter throws, the empty Catch leaves this 255 as the result.
   SetComConfig = 255 'No OK
   Try
     iComma1 = InStr(1, sParam, ",")
     iComma2 = InStr(iComma1 + 1, sParam, ",")
     iComma3 = InStr(iComma2 + 1, sParam, ",")
     iComma4 = InStr(iComma3 + 1, sParam, ",")
     ' The settings string needs four commas in order, such as "1,9600,n,8,1", which gives
     ' COM1, 9600 baud, no parity, 8 data bits and one stop bit. A missing comma makes InStr
     ' return 0, so the order test fails and 252 is returned.
     If iComma1 < iComma2 And iComma2 < iComma3 And iComma3 < iComma4 Then
       m_oSerial.PortName = "COM" & Mid$(sParam, 1, iComma1 - 1)
       sStr1 = Mid$(sParam, iComma1 + 1, iComma2 - iComma1 - 1)
       m_oSerial.BaudRate = Val(sStr1)
       ' Only the first letter is read, and it must be lower case. Any other letter falls back
       ' to no parity.
       sStr2 = Mid$(sParam, iComma2 + 1, 1)
       If sStr2 = "n" Then
         m_oSerial.Parity = Parity.None
       ElseIf sStr2 = "e" Then
         m_oSerial.Parity = Parity.Even
       ElseIf sStr2 = "o" Then
         m_oSerial.Parity = Parity.Odd
       ElseIf sStr2 = "s" Then
         m_oSerial.Parity = Parity.Space
       ElseIf sStr2 = "m" Then
         m_oSerial.Parity = Parity.Mark
       Else
         m_oSerial.Parity = Parity.None
       End If

       ' Only one character is read, so data bits must be a single digit.
       sStr1 = Mid$(sParam, iComma3 + 1, 1)
       m_oSerial.DataBits = Val(sStr1)
       ' Stop bits take the rest of the string, and "1.5" must match exactly. Other values fall
       ' back to one stop bit.
       sStr2 = Mid$(sParam, iComma4 + 1)
       If sStr2 = "0" Then
         m_oSerial.StopBits = StopBits.None
       ElseIf sStr2 = "1" Then
         m_oSerial.StopBits = StopBits.One
       ElseIf sStr2 = "1.5" Then
         m_oSerial.StopBits = StopBits.OnePointFive
       ElseIf sStr2 = "2" Then
         m_oSerial.StopBits = StopBits.Two
       Else
         m_oSerial.StopBits = StopBits.One
       End If
       SetComConfig = 0 'Seteado el puerto OK
     Else
       SetComConfig = 252 'Parametros incorrectos
     End If
   Catch
   End Try
 End Function
End Class
