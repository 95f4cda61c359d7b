' Four Friend value-type records with only public fields and no methods. Three pair a Boolean flag
' with application and node id bytes, and their timeout, retry and id fields are Byte, so each
' holds 0 to 255.
Option Strict On
Option Explicit On

Friend Structure ListNodeUDP
    Public bOcupat As Boolean
    Public uiAppId As Byte
    Public uiNodeId As Byte
    Public sIPAddress As String
    Public iPort As Integer
End Structure
Friend Structure CtrlTrama
    Public bOcupat As Boolean
    Public uiAppId As Byte
    Public uiNodeId As Byte
    Public uiIdTrama As Byte
    Public sTrama As String
    Public sETB As String
    Public uiTimeOut As Byte
    Public uiNumRetry As Byte
    Public uiRespTOUT As Byte
End Structure
Friend Structure ParamNode
    Public bytHard As Byte
    Public bytModel As Byte
End Structure
Friend Structure ListClientTCP
    Public bOcupat As Boolean
    Public uiAppId As Byte
    Public uiNodeId As Byte
    Public uiTimeOut As Byte
    Public sDataReb As String
End Structure
