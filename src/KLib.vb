''' <summary>
''' Hex and check helpers shared by the frame builders. Bytes map to characters through Chr/Asc,
''' the same ANSI code page every transport uses.
''' </summary>
Module KLib

    ''' <summary>Each pair of hex digits becomes one character.</summary>
    Public Function Hex2Bin(ByVal sHex As String) As String
        Dim i As Integer
        Dim sBin As String = ""
        For i = 1 To Len(sHex) - 1 Step 2
            sBin = sBin & Chr(CInt(Val("&H" & Mid(sHex, i, 2))))
        Next
        Return sBin
    End Function

    ''' <summary>Each character becomes two upper-case hex digits.</summary>
    Public Function Bin2Hex(ByVal sBin As String) As String
        Dim i As Integer
        Dim sHex As String = ""
        For i = 1 To Len(sBin)
            sHex = sHex & b2h(Asc(Mid(sBin, i, 1)))
        Next
        Return sHex
    End Function

    Public Function Hex2(ByVal b As Byte) As String
        Return b2h(b)
    End Function

    Public Function Hex4(ByVal n As Integer) As String
        Return Right("0000" & Hex(n), 4)
    End Function

    Public Function b2h(ByVal b As Byte) As String
        Return Right("00" & Hex(b), 2)
    End Function

    ''' <summary>True when s is exactly n characters long and each is a hex digit.</summary>
    Public Function ChkHexString(ByVal s As String, ByVal n As Integer) As Boolean
        Return Len(s) = n AndAlso Not s Like "*[!0-9A-Fa-f]*"
    End Function

    Public Function ChkDecString(ByVal s As String, ByVal n As Integer) As Boolean
        Return Len(s) = n AndAlso Not s Like "*[!0-9]*"
    End Function

    ''' <summary>As ChkHexString, where a character may also be "*".</summary>
    Public Function ChkHexAstString(ByVal s As String, ByVal n As Integer) As Boolean
        Return Len(s) = n AndAlso Not s Like "*[!0-9A-Fa-f*]*"
    End Function

    ''' <summary>Sum of the character codes modulo 256, as two upper-case hex digits.</summary>
    Public Function ETB_CalcCRC(ByVal s As String) As String
        Dim i As Integer, iCRC As Integer
        For i = 1 To Len(s)
            iCRC = (iCRC + Asc(Mid(s, i, 1))) Mod 256
        Next
        Return b2h(CByte(iCRC))
    End Function

End Module
