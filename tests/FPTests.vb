Public Class FPTests

    Private Shared Function Build(ByVal sIns As String, ByVal sData As String) As String
        Dim sStream As String = "x"
        Assert.True(FPTX1_BuildStream(sIns, sData, sStream))
        Return KLib.Bin2Hex(sStream)
    End Function

    Private Shared Sub AssertRefused(ByVal sIns As String, ByVal sData As String)
        Dim sStream As String = "x"
        Assert.False(FPTX1_BuildStream(sIns, sData, sStream))
        Assert.Equal("", sStream)
    End Sub

    <Fact>
    Public Sub BuildsFDACommands()
        ' Header: 00, command, param1 and param2 low byte first, length low byte first, 00, sum.
        Assert.Equal("000500000000000000000005", Build("05", ""))
        ' SET_TIME: payload of six 16-bit fields, year first, each low byte first.
        Assert.Equal("002400000000" & "0C000000" & "00" & "30" & "EA0706000F000C001E002D00", Build("24", "15062026123045"))
        ' DB_ADD_REC: the flag in param1, the ID low byte first, two zero bytes, template, time.
        Dim sTemplate = New String("A"c, 1600)
        Dim sRec = Build("71", "01" & "0102" & sTemplate & "15062026123045")
        Assert.Equal("0071" & "0100" & "0000" & "30030000" & "00" & "A5", Left(sRec, 24))
        Assert.Equal("02010000" & sTemplate & "EA0706000F000C001E002D00", Mid(sRec, 25))
        ' Generic: the header fields as given, and the payload's byte count in the length field.
        Assert.Equal("0099" & "3412" & "7856" & "02000000" & "00" & "AF" & "CAFE", Build("FF", "00" & "99" & "1234" & "5678" & "CAFE"))
    End Sub

    <Fact>
    Public Sub BuildsFIMCommands()
        ' 7E, five 4-byte fields high byte first, then their sum.
        Assert.Equal("7E" & "00000001" & New String("0"c, 32) & "00000001", Build("FIM01", ""))
        ' With a payload: the length field, the payload, and the payload sum after it.
        Assert.Equal("7E" & "00000013" & "00000000" & "00000000" & "0000000A" & "00000000" & "0000001D" &
                     "0102030405060708090A" & "00000037", Build("FIM13", "0102030405060708090A"))
        ' SET_MASTER: the first 8 chars are param1, the rest is the payload.
        Assert.Equal("7E" & "00000024" & "00000001" & "00000000" & "0000000A" & "00000000" & "0000002F" &
                     "0102030405060708090A" & "00000037", Build("FIM24", "00000001" & "0102030405060708090A"))
        ' A RID may hold "*" wildcards.
        Assert.StartsWith("7E00000013", Build("FIM13", "01020304050607080A**"))
    End Sub

    <Fact>
    Public Sub PassesPlainTextAndRefusesBadCommands()
        Dim sStream As String = ""
        Assert.True(FPTX1_BuildStream(strINSFP_PLAIN, "raw text", sStream))
        Assert.Equal("raw text", sStream)
        AssertRefused("99", "")
        AssertRefused("05", "00")
        AssertRefused("55", "12G4")
        AssertRefused("FIM13", "0102030405060708090")
    End Sub

    Private Shared Function FDA(ByVal sHex As String) As String
        ' Appends the sum of the 11 header bytes.
        Dim sFrame = KLib.Hex2Bin(sHex)
        Dim iSum As Integer = 0
        For i = 1 To 11
            iSum = (iSum + Asc(Mid(sFrame, i, 1))) Mod 256
        Next
        Return Left(sFrame, 11) & Chr(iSum) & Mid(sFrame, 12)
    End Function

    <Fact>
    Public Sub DecodesFDAReplies()
        Dim sIns As String = "", sData As String = ""
        Assert.True(FPRX_FDAStreamLL2InsDataHL(FDA("0005341278560000000000"), sIns, sData))
        Assert.Equal("05", sIns)
        Assert.Equal("00;12345678", sData)
        ' A reply with a status other than 0 returns only the status.
        Assert.True(FPRX_FDAStreamLL2InsDataHL(FDA("0005341278560000000001"), sIns, sData))
        Assert.Equal("01;", sData)
        ' GET_TIME gives back the digits SET_TIME takes.
        Assert.True(FPRX_FDAStreamLL2InsDataHL(FDA("004400000000" & "0C000000" & "00" & "EA0706000F000C001E002D00"), sIns, sData))
        Assert.Equal("44", sIns)
        Assert.Equal("00;15062026123045", sData)
        ' An unlisted code returns the header fields, then the payload.
        Assert.True(FPRX_FDAStreamLL2InsDataHL(FDA("0099341278560200000000" & "CAFE"), sIns, sData))
        Assert.Equal("FF", sIns)
        Assert.Equal("00;009912345678CAFE", sData)
    End Sub

    <Fact>
    Public Sub RefusesBrokenFDAReplies()
        Dim sIns As String = "x", sData As String = "x"
        Dim sGood = FDA("0005341278560000000000")
        For Each sBad In {Left(sGood, 11), sGood & Chr(0), Left(sGood, 11) & Chr(Asc(Right(sGood, 1)) + 1)}
            Assert.False(FPRX_FDAStreamLL2InsDataHL(sBad, sIns, sData))
            Assert.Equal("", sIns)
            Assert.Equal("", sData)
        Next
    End Sub

    <Fact>
    Public Sub DecodesFIMReplies()
        Dim sIns As String = "", sData As String = ""
        Assert.True(FPRX_FIMStreamLL2InsDataHL(KLib.Hex2Bin("7E" & "00000001" & "11223344" & "55667788" & "00000000" & "00000000" & "00000265"), sIns, sData))
        Assert.Equal("FIM01", sIns)
        Assert.Equal("00000000;1122334455667788", sData)
        ' IDENTIFY with a 10-byte payload and its sum.
        Assert.True(FPRX_FIMStreamLL2InsDataHL(KLib.Hex2Bin("7E" & "00000012" & "00000005" & "00000000" & "0000000A" & "00000000" & "00000021" &
                                                            "0102030405060708090A" & "00000037"), sIns, sData))
        Assert.Equal("FIM12", sIns)
        Assert.Equal("00000000;000000050102030405060708090A", sData)
        ' Status 3 in the last field: only the status comes back.
        Assert.True(FPRX_FIMStreamLL2InsDataHL(KLib.Hex2Bin("7E" & "00000001" & "11223344" & "55667788" & "00000000" & "00000003" & "00000268"), sIns, sData))
        Assert.Equal("00000003;", sData)
        ' Every byte of the command field counts: 00 01 00 01 is no known command.
        Assert.True(FPRX_FIMStreamLL2InsDataHL(KLib.Hex2Bin("7E" & "00010001" & New String("0"c, 32) & "00000002"), sIns, sData))
        Assert.Equal("FIMFF", sIns)
        Assert.Equal("00000000;000100010000000000000000", sData)
    End Sub

    <Fact>
    Public Sub RefusesBrokenFIMReplies()
        Dim sIns As String = "x", sData As String = "x"
        For Each sBad In {"7E0000000100", ' short
                          "7E" & "00000001" & New String("0"c, 32) & "00000001" & "00", ' one byte too many
                          "7E" & "00000001" & New String("0"c, 32) & "00000002", ' header sum
                          "7E" & "00000012" & "00000000" & "00000000" & "00000002" & "00000000" & "00000014" & "0102" & "00000004"} ' payload sum
            Assert.False(FPRX_FIMStreamLL2InsDataHL(KLib.Hex2Bin(sBad), sIns, sData))
            Assert.Equal("", sIns)
            Assert.Equal("", sData)
        Next
    End Sub

End Class
