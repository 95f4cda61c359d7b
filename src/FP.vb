''' <summary>
''' Converts between readable hex-text commands and the binary frames of two fingerprint device
''' protocols: one with a 12-byte header whose fields go low byte first, and one with a 25-byte
''' header whose fields stay big-endian. FPTX1_BuildStream checks a command code and its argument
''' text, lays the frame out as big-endian hex in strNormal, and passes it to
''' FPTX_FDAStreamML2StreamLL or FPTX_FIMStreamML2StreamLL. Those subs reorder fields where needed,
''' add checksums and emit one Char per byte. FPRX_FDAStreamLL2InsDataHL and
''' FPRX_FIMStreamLL2InsDataHL work the other way: they verify size and checksums, then rebuild the
''' command name and a "status;data" hex string. The module keeps no state between calls, since it
''' holds only constants, so the public functions can be called in any order.
''' </summary>
Public Module FP

    ' VER 2.1 6/6/06 : add _HD for (HD) series
    Public Const strMOD_FP_VER As String = "VER 2.1 6/6/06"


    ' this is just for your application
    Public Const strINSFP_PLAIN As String = ">>"

    ' the instruction of FDA Series
    Private Const strINSFP_FDA_GET_VERSION As String = "05"
    ''' <summary>
    ''' Each FDA code is the command byte written as two hex chars. FPTX1_BuildStream places it as
    ''' the second text byte of the frame, and FPRX_FDAStreamLL2InsDataHL maps a received command
    ''' byte back to these constants through a chain of ElseIf tests on the numeric value. For
    ''' example, "10" pairs with &amp;H10 there. A code changed here must also change in that
    ''' matching test, or replies will fall to the generic branch.
    ''' </summary>
    Private Const strINSFP_FDA_DEVICE_TEST As String = "10"
    Private Const strINSFP_FDA_EXP_AUTOTUNING As String = "16"
    Private Const strINSFP_FDA_SET_EXP As String = "22"
    Private Const strINSFP_FDA_SET_GAIN As String = "23"
    Private Const strINSFP_FDA_SET_TIME As String = "24"
    Private Const strINSFP_FDA_SET_SECU_LEVEL As String = "25"
    Private Const strINSFP_FDA_GET_MINUTIAE As String = "40"
    Private Const strINSFP_FDA_GET_GAIN As String = "41"
    Private Const strINSFP_FDA_GET_EXP As String = "42"
    Private Const strINSFP_FDA_GET_TIME As String = "44"
    Private Const strINSFP_FDA_GET_SECU_LEVEL As String = "45"
    Private Const strINSFP_FDA_FP_VERIFY As String = "55"

    ''' <summary>
    ''' The 7x codes act on the stored record database and the 8x codes on log records. Replies to
    ''' 73, 74, 75 and 77 carry the same 816-byte record payload, so those four receive branches
    ''' share one decoding layout.
    ''' </summary>
    Private Const strINSFP_FDA_DB_GET_RECCOUNT As String = "70"
    Private Const strINSFP_FDA_DB_ADD_REC As String = "71"
    Private Const strINSFP_FDA_DB_DELETE_REC As String = "72"
    Private Const strINSFP_FDA_DB_GET_REC As String = "73"
    Private Const strINSFP_FDA_DB_GET_FIRSTREC As String = "74"
    Private Const strINSFP_FDA_DB_GET_NEXTREC As String = "75"
    Private Const strINSFP_FDA_DB_DELETE_ALL As String = "76"
    Private Const strINSFP_FDA_DB_GET_CURRENTREC As String = "77"
    Private Const strINSFP_FDA_DB_GET_LOGRECCOUNT As String = "80"
    Private Const strINSFP_FDA_DB_GET_LOGREC As String = "81"
    Private Const strINSFP_FDA_DB_DEL_ALLREC As String = "82"

    ''' <summary>
    ''' D0 sends a 400-byte template payload with param1 set to 1. Its reply is decoded to the
    ''' status byte only, whatever else the frame carries.
    ''' </summary>
    Private Const strINSFP_FDA_INSTANT_VERIFY As String = "D0"
    ''' <summary>
    ''' FF does not name a device command. On the send side it selects the path where the caller
    ''' supplies the raw header fields. On the receive side it is the insHL given to any reply whose
    ''' command byte matches none of the listed codes.
    ''' </summary>
    Private Const strINSFP_FDA_GENERIC As String = "FF"


    ' the instruction of FIM
    Private Const strINSFP_FIM_R_CONNECTION As String = "FIM01"
    ''' <summary>
    ''' FIM names carry a "FIM" prefix and the command number in hex. BuildStream writes that number
    ''' as the first 4-byte field, so "FIM2F" becomes "0000002F". FPRX_FIMStreamLL2InsDataHL maps
    ''' the echoed number back to these names in its Select Case.
    ''' </summary>
    Private Const strINSFP_FIM_SET_BAUDRATE As String = "FIM02"
    Private Const strINSFP_FIM_GET_VERSION2 As String = "FIM04"
    Private Const strINSFP_FIM_VERIFY_FP As String = "FIM11"
    Private Const strINSFP_FIM_IDENTIFY_FP As String = "FIM12"
    Private Const strINSFP_FIM_IDENTIFY_RID_FP As String = "FIM13"
    Private Const strINSFP_FIM_INSTANT_MATCHING As String = "FIM15"
    Private Const strINSFP_FIM_INSTANT_MATCHING_HD As String = "FIM15HD"
    Private Const strINSFP_FIM_GET_MINUTIAE As String = "FIM16"
    Private Const strINSFP_FIM_GET_MINUTIAE_HD As String = "FIM16HD"
    Private Const strINSFP_FIM_DELETE_FP As String = "FIM22"
    Private Const strINSFP_FIM_DELETE_ALL As String = "FIM23"
    Private Const strINSFP_FIM_SET_MASTER As String = "FIM24"
    Private Const strINSFP_FIM_LEAVE_MASTER_MODE As String = "FIM26"
    Private Const strINSFP_FIM_SET_MASTER_PASSWORD As String = "FIM27"
    Private Const strINSFP_FIM_DELETE_MASTER_PASSWORD As String = "FIM2E"
    Private Const strINSFP_FIM_ENTER_MASTER_MODE2 As String = "FIM2F"
    Private Const strINSFP_FIM_GET_FP_LIST2 As String = "FIM30"
    Private Const strINSFP_FIM_GET_MASTER_LIST2 As String = "FIM31"
    Private Const strINSFP_FIM_REGISTER_FP As String = "FIM33"
    Private Const strINSFP_FIM_ADD_FP As String = "FIM35"
    Private Const strINSFP_FIM_SET_OPP_OPTION As String = "FIM40"
    Private Const strINSFP_FIM_GET_OPP_OPTION As String = "FIM41"
    Private Const strINSFP_FIM_SET_SECURITY_LEVEL As String = "FIM42"
    Private Const strINSFP_FIM_GET_SECURITY_LEVEL As String = "FIM43"
    Private Const strINSFP_FIM_SET_CAPTURE_OPTION As String = "FIM44"
    Private Const strINSFP_FIM_GET_CAPTURE_OPTION As String = "FIM45"
    Private Const strINSFP_FIM_SET_CAPTURE_PERIOD As String = "FIM4A"
    Private Const strINSFP_FIM_GET_CAPTURE_PERIOD As String = "FIM4B"
    Private Const strINSFP_FIM_SET_TIME As String = "FIM65"
    Private Const strINSFP_FIM_GET_TIME As String = "FIM66"
    Private Const strINSFP_FIM_GET_IMAGE_QUALITY As String = "FIM68"
    ''' <summary>
    ''' FIMFF works like FF does for FDA. The caller supplies the command and both params directly,
    ''' and any reply with an unlisted command number is labelled with this name.
    ''' </summary>
    Private Const strINSFP_FIM_GENERIC As String = "FIMFF"

    '>>INSHH>>DataHH;;
    Public Function FPTX1_BuildStream(ByVal insHL As String, ByVal DataHL As String, ByRef StreamLL As String) As Boolean
        'FP !!
        '=====================================================================================
        Dim payloadLen, i As Integer
        ' Turns a command code and its hex argument text into a ready-to-send frame. It returns
        ' True with StreamLL filled when insHL is known and DataHL fits that command's rules;
        ' otherwise it returns False with StreamLL empty. FDA codes are two hex chars and FIM
        ' codes carry the "FIM" prefix, so FDA "22" and FIM "FIM22" never clash.
        Dim strTemp, strData, strNormal As String

        ' Clearing first means a StreamLL value passed in by reference never survives the call.
        ' That includes an insHL that matches no Case, where no branch writes to StreamLL at all.
        StreamLL = ""

        ' fOK becomes True only inside a branch whose argument checks passed, and only after
        ' StreamLL was built. An unknown insHL, or a known one with unacceptable DataHL, leaves it
        ' False.
        Dim fOK As Boolean = False

        ' The match is on the exact string, so leading zeros and the FIM prefix matter. For
        ' example, "5" selects nothing, while "05" selects GET_VERSION.
        Select Case insHL

            ' The plain code sends DataHL unchanged, with no header or checksum.
            Case strINSFP_PLAIN
                ' No hex decoding, checksum or length test is applied here. With an empty DataHL
                ' this branch returns True with an empty StreamLL, which no other branch can
                ' produce.
                StreamLL = DataHL
                fOK = True

            Case strINSFP_FDA_GET_VERSION
                ' Commands without arguments accept only an empty DataHL. Any text makes the call
                ' return False.
                If Len(DataHL) = 0 Then
                    ' strNormal is rebuilt from empty in every branch. Its first 22 chars must
                    ' keep the fixed field widths, because FPTX_FDAStreamML2StreamLL reads every
                    ' header field by char position, not by delimiter.
                    strNormal = ""
                    ' FDA text layout: 1 byte, command, 2-byte param1, 2-byte param2, 4-byte
                    ' payload length, 1 byte, then the payload, each field high byte first.
                    ' FPTX_FDAStreamML2StreamLL reorders the fields for the wire.
                    strNormal += "00"
                    strNormal += strINSFP_FDA_GET_VERSION
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    ' The length field here is zero, so the sub copies no payload bytes and the
                    ' resulting frame is exactly 12 bytes: the header plus the checksum.
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DEVICE_TEST
                ' Only test modes 00 to 03 are sent, and the mode goes in the low byte of param1.
                If DataHL = "00" Or DataHL = "01" Or DataHL = "02" Or DataHL = "03" Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DEVICE_TEST
                    ' The mode sits in the low byte of param1. For example, DataHL "02" makes
                    ' param1 "0002", which reaches the wire as 02 00 after the byte swap in
                    ' FPTX_FDAStreamML2StreamLL.
                    strNormal += "00" + DataHL      '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_EXP_AUTOTUNING
                ' This frame differs from GET_VERSION only in the command byte. All other header
                ' bytes are zero, so the checksum byte equals the command byte, 16.
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_EXP_AUTOTUNING
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_SET_EXP
                If ChkHexString(DataHL, 8) Then
                    ' Both values are 4 chars read as hex. param1 may be at most 302 (&H12E) and
                    ' param2 at most 360 (&H168).
                    If (Val("&H" & Mid(DataHL, 1, 4)) <= 302 And Val("&H" & Mid(DataHL, 5, 4)) <= 360) Then
                        strNormal = ""
                        strNormal += "00"
                        strNormal += strINSFP_FDA_SET_EXP
                        ' For example, "012C0168" reads as 300 and 360, both within the limits
                        ' above. The sub then sends param1 as 2C 01 and param2 as 68 01, low byte
                        ' first.
                        strNormal += Mid(DataHL, 1, 4)   '2-byte
                        strNormal += Mid(DataHL, 5, 4)   '2-byte
                        strNormal += "00000000" '4-byte
                        strNormal += "00"
                        Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FDA_SET_GAIN
                ' The gain must be one of the single-bit values 01, 02, 04 or 08.
                If DataHL = "01" Or DataHL = "02" Or DataHL = "04" Or DataHL = "08" Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_SET_GAIN
                    strNormal += "00" + DataHL     '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_SET_TIME
                ' DataHL is 14 decimal digits. The payload length 0x0C matches the 12 bytes that
                ' TimeinfoHL2TimeinfoLL returns.
                If ChkDecString(DataHL, 14) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_SET_TIME
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "0000000C" '4-byte
                    strNormal += "00"
                    ' The 24 time chars follow the 22 header chars. Because the length field says
                    ' 0x0C, the sub copies exactly 12 payload bytes, starting at char 23.
                    strNormal += TimeinfoHL2TimeinfoLL(DataHL)
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_SET_SECU_LEVEL
                If ChkHexString(DataHL, 4) Then
                    ' Each level is one hex byte from 1 to 9, so DataHL "0305" sets levels 3 and
                    ' 5. Each level goes in the low byte of a 2-byte parameter.
                    If (Val("&H" & Mid(DataHL, 1, 2)) >= 1 And Val("&H" & Mid(DataHL, 1, 2)) <= 9 And Val("&H" & Mid(DataHL, 3, 2)) >= 1 And Val("&H" & Mid(DataHL, 3, 2)) <= 9) Then
                        strNormal = ""
                        strNormal += "00"
                        strNormal += strINSFP_FDA_SET_SECU_LEVEL
                        strNormal += "00" + Mid(DataHL, 1, 2)   '1-byte
                        strNormal += "00" + Mid(DataHL, 3, 2)   '1-byte
                        strNormal += "00000000" '4-byte
                        strNormal += "00"
                        Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FDA_GET_MINUTIAE
                If ChkHexString(DataHL, 2) Then
                    ' The byte is read as hex, so "64" (100) is the largest value accepted.
                    If Val("&H" & DataHL) <= 100 Then
                        strNormal = ""
                        strNormal += "00"
                        strNormal += strINSFP_FDA_GET_MINUTIAE
                        ' The value is hex text, so "32" asks for 50. A successful reply to code
                        ' 40 must carry exactly 400 payload bytes, or FPRX_FDAStreamLL2InsDataHL
                        ' returns False.
                        strNormal += "00" + DataHL     '1-byte
                        strNormal += "0000"   '2-byte
                        strNormal += "00000000" '4-byte
                        strNormal += "00"
                        Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FDA_GET_GAIN
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_GET_GAIN
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_GET_EXP
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_GET_EXP
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_GET_TIME
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_GET_TIME
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_GET_SECU_LEVEL
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_GET_SECU_LEVEL
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_FP_VERIFY
                If ChkHexString(DataHL, 4) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_FP_VERIFY
                    ' The 4 chars go straight into param1 in high-byte-first text. For example,
                    ' "000A" reaches the wire as 0A 00.
                    strNormal += Mid(DataHL, 1, 4)   '2-byte
                    ' param2 is fixed at 1 for this command.
                    strNormal += "0001"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_RECCOUNT
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_RECCOUNT
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_ADD_REC
                ' DataHL is 1620 chars: a 00 or 01 flag, a 4-char hex ID, 1600 hex chars of
                ' template, and 14 time digits starting at char 1607.
                If (Mid(DataHL, 1, 2) = "00" Or Mid(DataHL, 1, 2) = "01") And ChkHexString(Mid(DataHL, 3, 4), 4) And ChkHexString(Mid(DataHL, 7, 1600), 1600) And ChkDecString(Mid(DataHL, 1607, 14), 14) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_ADD_REC
                    ' Only the flag goes in the header, in the low byte of param1. The ID,
                    ' template and time are all carried in the payload.
                    strNormal += "00" + Mid(DataHL, 1, 2)   '1-byte
                    strNormal += "0000"   '2-byte
                    ' 0x330 is 816 payload bytes: a 2-byte ID, 2 zero bytes, 800 template bytes
                    ' and 12 time bytes.
                    strNormal += "00000330" '4-byte
                    strNormal += "00"
                    ' The ID is written low byte first, so "0102" goes out as 02 01.
                    strNormal += Mid(DataHL, 5, 2) + Mid(DataHL, 3, 2)
                    ' These two zero bytes sit between the ID and the template, so the template
                    ' starts at payload byte 5. That is the same offset the record decoders on the
                    ' receive side read from.
                    strNormal += "0000"
                    ' 1600 hex chars are 800 template bytes, which fill payload bytes 5 to 804.
                    strNormal += Mid(DataHL, 7, 1600)
                    ' The 12-byte time block fills payload bytes 805 to 816. That brings the total
                    ' to the 0x330 = 816 written in the length field.
                    strNormal += TimeinfoHL2TimeinfoLL(Mid(DataHL, 1607, 14))
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_DELETE_REC
                ' DELETE_REC puts its 4-char ID into param1, high byte first in text. ADD_REC is
                ' different: it places the ID inside the payload, low byte first.
                If ChkHexString(DataHL, 4) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_DELETE_REC
                    strNormal += Mid(DataHL, 1, 4)   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_REC
                If ChkHexString(DataHL, 4) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_REC
                    strNormal += Mid(DataHL, 1, 4)   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_FIRSTREC
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_FIRSTREC
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_NEXTREC
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_NEXTREC
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_DELETE_ALL
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_DELETE_ALL
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_CURRENTREC
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_CURRENTREC
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_LOGRECCOUNT
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_LOGRECCOUNT
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_GET_LOGREC
                If ChkHexString(DataHL, 4) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_GET_LOGREC
                    strNormal += Mid(DataHL, 1, 8)   '4-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_DB_DEL_ALLREC
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_DB_DEL_ALLREC
                    strNormal += "0000"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000000" '4-byte
                    strNormal += "00"
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_INSTANT_VERIFY
                ' 800 hex chars make 400 bytes, which is the 0x190 written as the payload length.
                If ChkHexString(DataHL, 800) Then
                    strNormal = ""
                    strNormal += "00"
                    strNormal += strINSFP_FDA_INSTANT_VERIFY
                    ' param1 is fixed at 1 here, and the caller's 800 hex chars all go in the
                    ' payload rather than the header.
                    strNormal += "0001"   '2-byte
                    strNormal += "0000"   '2-byte
                    strNormal += "00000190" '4-byte
                    strNormal += "00"
                    ' DataHL becomes the payload hex, starting at char 23, which is where the sub
                    ' begins reading payload bytes.
                    strNormal += DataHL
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FDA_GENERIC
                ' The first 12 chars fill the header fields. The 1644 limit leaves at most 1632
                ' hex chars after them.
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) >= 12 And Len(DataHL) <= 1644 Then
                    strNormal = ""
                    ' The caller's first 12 chars give the first byte, the command byte and both
                    ' params in text order. For example, "000500000000" reproduces the GET_VERSION
                    ' header exactly.
                    strNormal += Mid(DataHL, 1, 2)
                    strNormal += Mid(DataHL, 3, 2)
                    strNormal += Mid(DataHL, 5, 4)
                    strNormal += Mid(DataHL, 9, 4)
                    ' The length is computed here rather than taken from the caller. For example,
                    ' 1644 chars give (1644 - 12) / 2 = 816, which the loop below pads to
                    ' "00000330".
                    payloadLen = (Len(DataHL) - 12) / 2
                    strData = Hex(payloadLen)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    ' On this path the byte after the length is always sent as zero, so the caller
                    ' has no way to set it.
                    strNormal += "00"
                    ' Everything from char 13 on is payload. Mid with no length argument takes it
                    ' to the end of DataHL.
                    strNormal += Mid(DataHL, 13)
                    Call FPTX_FDAStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_R_CONNECTION
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    ' FIM text layout: five 4-byte fields as 40 hex chars (command, param1,
                    ' param2, payload length in bytes, and a last field that every case here sends
                    ' as zero), then the payload hex.
                    strNormal += "00000001"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    ' Every FIM branch ends with this call, which adds the 7E start byte and both
                    ' checksums. When all fields are zero except the command, the header checksum
                    ' is just the command number, 1 here.
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_SET_BAUDRATE
                ' Only the length of DataHL is tested in this branch. The 8 chars are placed into
                ' param2 as given.
                If Len(DataHL) = 8 Then
                    strNormal = ""
                    strNormal += "00000002"
                    strNormal += "00000000"
                    ' The 8 chars are used as param2.
                    strNormal += DataHL
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_VERSION2
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000004"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_VERIFY_FP
                If ChkHexString(DataHL, Len(DataHL)) Then
                    strTemp = Mid(DataHL, 1, 8)
                    ' param1 is the first 8 chars and must be 0 or 1. With 0 the payload is 10 or
                    ' 11 bytes (28 or 30 chars in all); with 1 it is 26 or 27 bytes (60 or 62
                    ' chars).
                    If (strTemp = "00000000" And (Len(DataHL) = 28 Or Len(DataHL) = 30)) Or (strTemp = "00000001" And (Len(DataHL) = 60 Or Len(DataHL) = 62)) Then
                        strNormal = ""
                        strNormal += "00000011"  '4-byte
                        strNormal += Mid(DataHL, 1, 8)  '4-byte
                        strNormal += "00000000"
                        ' From here on DataHL holds only what followed param1, so the length field
                        ' and the payload are taken from that remainder. For example, 28 input
                        ' chars leave 20, which gives 10 payload bytes.
                        DataHL = Mid(DataHL, 9)
                        ' The length field counts the bytes left after param1. For example, 20 hex
                        ' chars give 10, written as "0000000A".
                        payloadLen = Len(DataHL) / 2
                        strData = Hex(payloadLen)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        strNormal += DataHL
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_IDENTIFY_FP
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000012"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_IDENTIFY_RID_FP
                ' This is the only branch that validates with ChkHexAstString instead of
                ' ChkHexString.
                If ChkHexAstString(DataHL, Len(DataHL)) Then
                    ' The whole DataHL is the payload, 10 or 11 bytes long.
                    If Len(DataHL) = 20 Or Len(DataHL) = 22 Then
                        strNormal = ""
                        strNormal += "00000013"
                        strNormal += "00000000"
                        strNormal += "00000000"
                        ' For example, 20 chars give 10, written as length "0000000A", and 22
                        ' chars give 11, written as "0000000B".
                        payloadLen = Len(DataHL) / 2
                        strData = Hex(payloadLen)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        strNormal += DataHL
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_INSTANT_MATCHING
                ' 24 to 1624 hex chars give a payload of 12 to 812 bytes.
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) >= 24 And Len(DataHL) <= 1624 Then
                    strNormal = ""
                    strNormal += "00000015"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    ' At the upper limit, 1624 chars give 812 bytes, so the length is written
                    ' "0000032C". At the lower limit, 24 chars give 12 bytes, "0000000C".
                    payloadLen = Len(DataHL) / 2
                    strData = Hex(payloadLen)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    strNormal += "00000000"
                    strNormal += DataHL
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_INSTANT_MATCHING_HD
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) >= 24 And Len(DataHL) <= 1624 Then
                    strNormal = ""
                    strNormal += "00000015"
                    ' The HD form differs only in param1 = 1; the command code stays 15.
                    strNormal += "00000001"
                    strNormal += "00000000"
                    payloadLen = Len(DataHL) / 2
                    strData = Hex(payloadLen)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    strNormal += "00000000"
                    strNormal += DataHL
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_MINUTIAE
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000016"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_MINUTIAE_HD
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000016"
                    ' As with instant matching, the HD form only sets param1 to 1 and keeps
                    ' command code 16.
                    strNormal += "00000001"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_DELETE_FP
                If ChkHexString(DataHL, Len(DataHL)) Then
                    ' This branch takes the same 10-or-11-byte payload shape as IDENTIFY_RID_FP,
                    ' but validates it with ChkHexString. Both params are sent as zero.
                    If Len(DataHL) = 20 Or Len(DataHL) = 22 Then
                        strNormal = ""
                        strNormal += "00000022"
                        strNormal += "00000000"
                        strNormal += "00000000"
                        payloadLen = Len(DataHL) / 2
                        strData = Hex(payloadLen)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        strNormal += DataHL
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_DELETE_ALL
                If ChkHexString(DataHL, Len(DataHL)) Then
                    ' The 8 chars become param1 as given, with no payload.
                    If Len(DataHL) = 8 Then
                        strNormal = ""
                        strNormal += "00000023"
                        strNormal += DataHL
                        strNormal += "00000000"
                        strNormal += "00000000"
                        strNormal += "00000000"
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_SET_MASTER
                If ChkHexString(DataHL, Len(DataHL)) Then
                    If Len(DataHL) = 28 Or Len(DataHL) = 30 Then
                        strNormal = ""
                        strNormal += "00000024"
                        ' The first 8 chars become param1, and the rest, 20 or 22 chars, are the
                        ' payload. For example, 28 chars give (28 - 8) / 2 = 10 payload bytes,
                        ' written "0000000A".
                        strNormal += Mid(DataHL, 1, 8)
                        strNormal += "00000000"
                        payloadLen = (Len(DataHL) - 8) / 2
                        strData = Hex(payloadLen)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        strNormal += Mid(DataHL, 9)
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_LEAVE_MASTER_MODE
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000026"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_SET_MASTER_PASSWORD
                ' 32 hex chars give a 16-byte payload, so the length is "00000010".
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) = 32 Then
                    strNormal = ""
                    strNormal += "00000027"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    payloadLen = Len(DataHL) / 2
                    strData = Hex(payloadLen)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    strNormal += "00000000"
                    ' Because the length was fixed at 32 above, this Mid takes the whole of
                    ' DataHL.
                    strNormal += Mid(DataHL, 1, 32)
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_FP_LIST2
                ' Three forms are accepted: empty, 8 chars for param1, or 16 chars for param1 and
                ' param2.
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000030"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                ElseIf ChkHexString(DataHL, Len(DataHL)) Then
                    If Len(DataHL) = 8 Then
                        strNormal = ""
                        strNormal += "00000030"
                        ' With 8 chars only param1 is set and param2 stays zero. The 16-char form
                        ' below fills both params from the two halves.
                        strNormal += Mid(DataHL, 1, 8)
                        strNormal += "00000000"
                        strNormal += "00000000"
                        strNormal += "00000000"
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    ElseIf Len(DataHL) = 16 Then
                        strNormal = ""
                        strNormal += "00000030"
                        strNormal += Mid(DataHL, 1, 8)
                        strNormal += Mid(DataHL, 9, 8)
                        strNormal += "00000000"
                        strNormal += "00000000"
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_GET_MASTER_LIST2
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000031"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_DELETE_MASTER_PASSWORD
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "0000002E"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_ENTER_MASTER_MODE2
                i = Len(DataHL)
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) <= 62 Then
                    strNormal = ""
                    strNormal += "0000002F"
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += "00000000"
                    ' For example, 28 chars give (28 - 8) / 2 = 10 payload bytes, written
                    ' "0000000A". The payload is then taken from char 9 onward.
                    i = (Len(DataHL) - 8) / 2
                    strData = Hex(i)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    strNormal += "00000000"
                    strNormal += Mid(DataHL, 9, 52)
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_REGISTER_FP
                i = Len(DataHL)
                If ChkHexString(DataHL, Len(DataHL)) Then
                    ' The first 8 chars are param1 and the next 8 are param2. The rest, at most 54
                    ' chars or 27 bytes, is the payload.
                    If Len(DataHL) <= 70 Then
                        strNormal = ""
                        strNormal += "00000033"
                        strNormal += Mid(DataHL, 1, 8)
                        strNormal += Mid(DataHL, 9, 8)
                        ' For example, 36 chars leave (36 - 16) / 2 = 10 payload bytes. Exactly 16
                        ' chars send a zero length, and FPTX_FIMStreamML2StreamLL then adds no
                        ' payload checksum.
                        i = (Len(DataHL) - 16) / 2
                        strData = Hex(i)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        strNormal += Mid(DataHL, 17)
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If

            Case strINSFP_FIM_SET_OPP_OPTION
                If Len(DataHL) = 8 Then
                    strNormal = ""
                    strNormal += "00000040"
                    strNormal += "00000000"
                    ' Only the length is tested. The 8 chars become param2, while param1 stays
                    ' zero.
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If


            Case strINSFP_FIM_GET_OPP_OPTION
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000041"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_SET_SECURITY_LEVEL
                If Len(DataHL) = 8 Then
                    strNormal = ""
                    strNormal += "00000042"
                    strNormal += "00000000"
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_SECURITY_LEVEL
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000043"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_SET_CAPTURE_OPTION
                If Len(DataHL) = 8 Then
                    strNormal = ""
                    strNormal += "00000044"
                    strNormal += "00000000"
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                ElseIf Len(DataHL) = 16 Then
                    strNormal = ""
                    strNormal += "00000044"
                    ' In the 16-char form, the two halves fill param1 and param2. In the 8-char
                    ' form above, only param2 is filled.
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += Mid(DataHL, 9, 8)
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_CAPTURE_OPTION
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000045"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                ElseIf Len(DataHL) = 8 Then
                    strNormal = ""
                    strNormal += "00000045"
                    ' Here an 8-char argument goes into param1. SET_CAPTURE_OPTION's 8-char form
                    ' uses param2 instead.
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_SET_CAPTURE_PERIOD
                If Len(DataHL) = 8 Then
                    strNormal = ""
                    strNormal += "0000004A"
                    strNormal += "00000000"
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_GET_CAPTURE_PERIOD
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "0000004B"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_SET_TIME
                ' Accepts up to 16 hex chars, an 8-byte payload.
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) <= 16 Then
                    strNormal = ""
                    strNormal += "00000065"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    ' For example, 16 chars give 8 bytes, written "00000008". Empty input gives a
                    ' zero length and no payload, so the frame is 25 bytes with no payload
                    ' checksum.
                    i = Len(DataHL) / 2
                    strData = Hex(i)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    strNormal += "00000000"
                    strNormal += Mid(DataHL, 1, 16)
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If


            Case strINSFP_FIM_GET_TIME
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000066"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

            Case strINSFP_FIM_ADD_FP
                i = Len(DataHL)
                If ChkHexString(DataHL, Len(DataHL)) Then
                    ' For input up to 1610 chars, param1 is fixed at 1, the first 8 chars become
                    ' param2, and up to 1602 chars form the payload. Longer input is sent whole as
                    ' payload, with param2 left at zero.
                    If Len(DataHL) <= 1610 Then
                        strNormal = ""
                        strNormal += "00000035"
                        strNormal += "00000001"
                        strNormal += Mid(DataHL, 1, 8)
                        ' After this cut DataHL holds only the payload part, so i counts payload
                        ' bytes. For example, 1610 chars leave 1602, so i = 801, written
                        ' "00000321".
                        DataHL = Mid(DataHL, 9)
                        i = Len(DataHL) / 2
                        strData = Hex(i)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        ' Taking i * 2 chars copies exactly the number of bytes stated in the
                        ' length field.
                        strNormal += Mid(DataHL, 1, i * 2)
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    Else
                        strNormal = ""
                        strNormal += "00000035"
                        strNormal += "00000001"
                        strNormal += "00000000"
                        ' In this branch the whole input is payload and param2 stays zero. For
                        ' example, 1612 chars give i = 806, written "00000326".
                        i = Len(DataHL) / 2
                        strData = Hex(i)
                        While Len(strData) < 8
                            strData = "0" & strData
                        End While
                        strNormal += strData
                        strNormal += "00000000"
                        strNormal += Mid(DataHL, 1, i * 2)
                        Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                        fOK = True
                    End If
                End If


            Case strINSFP_FIM_GENERIC
                ' The first 24 chars are command, param1 and param2. The rest is payload, at most
                ' 1600 chars or 800 bytes.
                If ChkHexString(DataHL, Len(DataHL)) And Len(DataHL) >= 24 And Len(DataHL) <= 1624 Then
                    strNormal = ""
                    ' Chars 1 to 8 become the command field, so any command number can be sent
                    ' through this path, including numbers that have their own branch above.
                    strNormal += Mid(DataHL, 1, 8)
                    strNormal += Mid(DataHL, 9, 8)
                    strNormal += Mid(DataHL, 17, 8)
                    ' For example, 24 chars give (24 - 24) / 2 = 0, which makes a 25-byte frame.
                    ' 1624 chars give 800 bytes, written "00000320".
                    i = (Len(DataHL) - 24) / 2
                    strData = Hex(i)
                    While Len(strData) < 8
                        strData = "0" & strData
                    End While
                    strNormal += strData
                    strNormal += "00000000"
                    strNormal += Mid(DataHL, 25)
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If
            Case strINSFP_FIM_GET_IMAGE_QUALITY
                If Len(DataHL) = 0 Then
                    strNormal = ""
                    strNormal += "00000068"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    strNormal += "00000000"
                    Call FPTX_FIMStreamML2StreamLL(strNormal, StreamLL)
                    fOK = True
                End If

        End Select

        ' Keeps StreamLL empty whenever False is returned.
        If Not fOK Then StreamLL = ""
        ' An empty StreamLL together with True can only come from the plain branch with an empty
        ' DataHL. Every other successful branch emits at least a 12- or 25-byte header.
        FPTX1_BuildStream = fOK

    End Function


    ''' <summary>
    ''' Packs 14 decimal digits into a 12-byte time block of 24 hex chars: six 16-bit fields, low
    ''' byte first. The year from digits 5-8 comes first, then digits 3-4, 1-2, 9-10, 11-12 and
    ''' 13-14, each followed by a zero high byte.
    ''' </summary>
    Private Function TimeinfoHL2TimeinfoLL(ByVal TimeinfoHL As String) As String
        Dim tempY As Integer
        Dim tempYHL As String
        Dim TimeinfoLL As String

        TimeinfoLL = ""

        ' For example, year digits 4660 give &H1234, which is written as "3412".
        tempY = Val(Mid(TimeinfoHL, 5, 4))
        ' Hex writes no leading zeros, so the loop below pads to 4 chars. For example, 1000
        ' becomes "3E8", padded to "03E8", and is written as "E803".
        tempYHL = Hex(tempY)
        ' Four decimal digits are at most 9999, which is hex 270F, so the padded year is never
        ' longer than 4 chars.
        While Len(tempYHL) < 4
            tempYHL = "0" + tempYHL
        End While

        TimeinfoLL = TimeinfoLL & Mid(tempYHL, 3, 2) & Mid(tempYHL, 1, 2)
        ' Two decimal digits are at most 99, well inside CByte's range.
        TimeinfoLL = TimeinfoLL & b2h(CByte(Val(Mid(TimeinfoHL, 3, 2)))) & "00"
        ' Each two-digit field is read as decimal. For example, digits "31" give the value 31, the
        ' byte 1F, followed by a zero high byte.
        TimeinfoLL = TimeinfoLL & b2h(CByte(Val(Mid(TimeinfoHL, 1, 2)))) & "00"
        TimeinfoLL = TimeinfoLL & b2h(CByte(Val(Mid(TimeinfoHL, 9, 2)))) & "00"
        TimeinfoLL = TimeinfoLL & b2h(CByte(Val(Mid(TimeinfoHL, 11, 2)))) & "00"
        TimeinfoLL = TimeinfoLL & b2h(CByte(Val(Mid(TimeinfoHL, 13, 2)))) & "00"

        ' FPRX_FDAStreamLL2InsDataHL reverses this packing through TimeinfoLL2TimeinfoHL, which
        ' reads bytes 5, 3, 1-2, 7, 9 and 11 in that order.
        Return TimeinfoLL
    End Function


    ''' <summary>
    ''' Wraps an FDA text frame into a 12-byte binary header followed by the payload. StreamML is
    ''' hex text laid out as: 1 byte, command, 2-byte param1, 2-byte param2, 4-byte payload length,
    ''' 1 byte, then the payload, each field high byte first. On the wire the two params and the
    ''' length go out low byte first, and byte 12 is a one-byte checksum.
    ''' </summary>
    Private Sub FPTX_FDAStreamML2StreamLL(ByVal StreamML As String, ByRef StreamLL As String)

        Dim i As Integer
        Dim payloadLen As Integer
        ' Indexes 1 to 12 are used and index 0 stays empty, so each index equals the 1-based byte
        ' position in the frame.
        Dim section() As Byte = New Byte(12) {}

        ' Two hex chars are at most FF, so each value Val returns fits the Byte it is stored in.
        section(1) = Val("&H" & Mid(StreamML, 1, 2))
        ' The command byte is copied to byte 2 in place, with no reordering.
        section(2) = Val("&H" & Mid(StreamML, 3, 2))
        ' The swapped indexes turn each big-endian text field into little-endian wire order. Chars
        ' 5-6, the high byte of param1, land in byte 4, and chars 7-8 land in byte 3.
        section(4) = Val("&H" & Mid(StreamML, 5, 2))
        ' Each 2-byte param is swapped the same way. For example, param1 "012C" goes out as 2C 01.
        section(3) = Val("&H" & Mid(StreamML, 7, 2))
        section(6) = Val("&H" & Mid(StreamML, 9, 2))
        section(5) = Val("&H" & Mid(StreamML, 11, 2))
        ' The 4-byte length is fully reversed. Chars 13-14 go to byte 10 and chars 19-20 to byte
        ' 7, so "00000330" goes out as 30 03 00 00.
        section(10) = Val("&H" & Mid(StreamML, 13, 2))
        section(9) = Val("&H" & Mid(StreamML, 15, 2))
        section(8) = Val("&H" & Mid(StreamML, 17, 2))
        section(7) = Val("&H" & Mid(StreamML, 19, 2))
        ' Byte 11 is copied in place. Every FDA branch in BuildStream writes it as 00, including
        ' the generic path.
        section(11) = Val("&H" & Mid(StreamML, 21, 2))

        ' The checksum is the sum of bytes 1 to 11 modulo 256. For example, a GET_VERSION frame of
        ' 00 05 followed by nine zero bytes gives 05.
        section(12) = 0
        ' Bytes 1 to 11 are summed in wire order. Since addition modulo 256 does not depend on
        ' order, the receive side gets the same value even though it sums the bytes after undoing
        ' the swap.
        i = 1
        Do While i <= 11
            ' Widening to Integer before the addition keeps the Byte sum from overflowing. Mod 256
            ' keeps the running total within one byte.
            section(12) = (CInt(section(12)) + section(i)) Mod 256
            i = i + 1
        Loop

        ' The header is emitted first, byte by byte, before any payload is added.
        StreamLL = ""
        i = 1

        Do While i <= 12
            ' Each byte travels as one Char, and the receive side reads it back with Asc. Callers
            ' must carry these strings one char per byte.
            StreamLL = StreamLL & Chr(section(i))
            i = i + 1
        Loop

        ' Only the low two bytes of the length field decide how many payload bytes are copied, so
        ' at most 65535 payload bytes go out. The receiver checks the same two bytes.
        payloadLen = 256 * section(8) + section(7)
        ' For example, the ADD_REC length "00000330" puts 30 in byte 7 and 03 in byte 8, giving
        ' 256 * 3 + 48 = 816 bytes to copy.
        i = 1

        ' For SET_TIME, a length of 0x0C makes this loop copy 12 bytes from chars 23 to 46 of
        ' StreamML.
        Do While i <= payloadLen
            ' Payload hex starts right after the 22 header chars.
            StreamLL = StreamLL & Chr(Val("&H" & Mid(StreamML, 23 + (i - 1) * 2, 2)))
            i = i + 1
        Loop

    End Sub


    ''' <summary>
    ''' Wraps a FIM text frame. It writes start byte 7E, then five 4-byte big-endian fields taken
    ''' from the first 40 hex chars: command, param1, param2, payload length and a last field. Next
    ''' come a 4-byte header checksum and the payload. A 4-byte payload checksum follows only when
    ''' the payload is not empty. A frame without payload is always 25 bytes.
    ''' </summary>
    Private Sub FPTX_FIMStreamML2StreamLL(ByVal StreamML As String, ByRef StreamLL As String)

        ' The sums and the length are held in Long, so large payload sums do not overflow while
        ' they are built.
        Dim i, payloadLen, chk As Long
        Dim payloadSum As Long
        Dim part3, part2, part1 As Long
        ' With an upper bound of 25, indexes 1 to 25 map to frame bytes 1 to 25, and index 0 is
        ' never used.
        Dim section(25) As Byte

        ' The start byte is not part of either checksum.
        section(1) = &H7E
        ' Sections 2 to 21 copy the 40 header chars in order with no reordering. FIM fields
        ' therefore stay big-endian on the wire, unlike FDA fields.
        section(2) = Val("&H" & Mid(StreamML, 1, 2))
        section(3) = Val("&H" & Mid(StreamML, 3, 2))
        section(4) = Val("&H" & Mid(StreamML, 5, 2))
        section(5) = Val("&H" & Mid(StreamML, 7, 2))
        section(6) = Val("&H" & Mid(StreamML, 9, 2))
        section(7) = Val("&H" & Mid(StreamML, 11, 2))
        section(8) = Val("&H" & Mid(StreamML, 13, 2))
        section(9) = Val("&H" & Mid(StreamML, 15, 2))
        section(10) = Val("&H" & Mid(StreamML, 17, 2))
        section(11) = Val("&H" & Mid(StreamML, 19, 2))
        section(12) = Val("&H" & Mid(StreamML, 21, 2))
        section(13) = Val("&H" & Mid(StreamML, 23, 2))
        section(14) = Val("&H" & Mid(StreamML, 25, 2))
        section(15) = Val("&H" & Mid(StreamML, 27, 2))
        section(16) = Val("&H" & Mid(StreamML, 29, 2))
        section(17) = Val("&H" & Mid(StreamML, 31, 2))
        section(18) = Val("&H" & Mid(StreamML, 33, 2))
        section(19) = Val("&H" & Mid(StreamML, 35, 2))
        section(20) = Val("&H" & Mid(StreamML, 37, 2))
        section(21) = Val("&H" & Mid(StreamML, 39, 2))
        '---------
        chk = 0
        i = 1
        ' The header checksum is the plain sum of the 20 field bytes, sections 2 to 21, held in a
        ' Long. Twenty bytes sum to at most 5100.
        Do While i <= 20
            ' With all fields zero except the command, this sum is the command number. For
            ' example, GET_VERSION2 gives 4, which is sent as 00 00 00 04.
            chk = chk + section(1 + i)
            i = i + 1
        Loop
        ' Integer division binds tighter than Mod, so this is ((chk \ 256) \ 256 \ 256) Mod 256,
        ' the top byte. Bytes 22 to 25 carry the sum high byte first, so a sum of 260 becomes 00
        ' 00 01 04.
        section(22) = chk \ 256 \ 256 \ 256 Mod 256
        ' Each of these lines takes one byte of the sum. Because integer division binds tighter
        ' than Mod, the divisions run first.
        section(23) = chk \ 256 \ 256 Mod 256
        section(24) = chk \ 256 Mod 256
        section(25) = chk Mod 256

        ' All 25 header bytes, including the header checksum, are emitted before any payload byte.
        StreamLL = ""
        i = 1
        Do While i <= 25
            StreamLL = StreamLL & Chr(section(i))
            i = i + 1
        Loop

        ' The payload length is read back from the length field the caller wrote (sections 14-17,
        ' big-endian). That field must equal the number of payload bytes in StreamML.
        part3 = section(14) * 256
        ' part3 is a Long, so the repeated multiplications by 256 for the top byte stay within
        ' range even at 255.
        part3 = part3 * 256
        part3 = part3 * 256
        part2 = section(15) * 256
        part2 = part2 * 256
        part1 = section(16) * 256
        ' For example, a length field "0000000A" gives 0 + 0 + 0 + 10 = 10 payload bytes to copy.
        payloadLen = part3 + part2 + part1 + section(17)

        i = 1
        Do While i <= payloadLen
            ' Payload hex starts after the 40 header chars.
            StreamLL = StreamLL & Chr(Val("&H" & Mid(StreamML, 41 + (i - 1) * 2, 2)))
            i = i + 1
        Loop

        ' No payload checksum is sent for an empty payload, so the receiver expects exactly 25
        ' bytes for such replies.
        If (payloadLen <> 0) Then
            ' The payload is read from StreamML a second time, at the same char offsets as the
            ' copy loop, so the sum covers exactly the bytes that were sent.
            payloadSum = 0
            i = 1
            Do While i <= payloadLen
                ' With at most 65535 bytes of at most 255 each, the sum stays well within Long.
                payloadSum = payloadSum + (Val("&H" & Mid(StreamML, 41 + (i - 1) * 2, 2)))
                i = i + 1
            Loop

            ' The payload checksum is the plain sum of the payload bytes, sent high byte first
            ' like the header checksum. For example, payload 01 FF gives 00 00 01 00.
            StreamLL = StreamLL & Chr((payloadSum \ 256 \ 256 \ 256) Mod 256)
            ' The remaining three lines give the lower bytes of the payload sum in descending
            ' order, completing the 4-byte field.
            StreamLL = StreamLL & Chr((payloadSum \ 256 \ 256) Mod 256)
            StreamLL = StreamLL & Chr((payloadSum \ 256) Mod 256)
            StreamLL = StreamLL & Chr((payloadSum) Mod 256)
        End If

    End Sub

    ' <<INSHH<<StatusHH;DataHH;
    Public Function FPRX_FDAStreamLL2InsDataHL(ByVal StreamLL As String, ByRef insHL As String, ByRef DataHL As String) As Boolean

        ' Checks and decodes one FDA reply. It returns False with insHL and DataHL empty in these
        ' cases: the frame is short, the length or checksum doesn't match, or a successful reply
        ' has the wrong size. Otherwise insHL is the command code and DataHL is the status byte in
        ' hex plus a semicolon, with the decoded fields added only for status 00.
        Dim chk As Boolean
        ' Indexes run from 0 to 12. Index 0 is never used, so section(n) matches the byte numbers
        ' used in the comments.
        Dim section(12) As Byte
        ' chk1 holds the computed checksum, which is kept within 0 to 255 by Mod on each step.
        Dim chk1, i As Integer
        Dim ins, payloadLen As Integer

        '---------
        chk = True

        ' A frame under 12 bytes is rejected before any Asc call by position, which would
        ' otherwise read past the end.
        If Len(StreamLL) < 12 Then
            chk = False
        End If
        '--------------

        If chk = True Then

            ' This mapping undoes the send-side swap, so section(n) becomes the n-th byte of the
            ' big-endian text layout. section(3) is the high and section(4) the low byte of
            ' param1. section(9) and section(10) are the low two bytes of the length, high first.
            section(1) = Asc(Mid(StreamLL, 1, 1))
            ' Byte 2 is the command byte, taken in place. It alone selects the decoding branch
            ' below.
            section(2) = Asc(Mid(StreamLL, 2, 1))
            section(4) = Asc(Mid(StreamLL, 3, 1))
            section(3) = Asc(Mid(StreamLL, 4, 1))
            section(6) = Asc(Mid(StreamLL, 5, 1))
            section(5) = Asc(Mid(StreamLL, 6, 1))
            section(10) = Asc(Mid(StreamLL, 7, 1))
            section(9) = Asc(Mid(StreamLL, 8, 1))
            section(8) = Asc(Mid(StreamLL, 9, 1))
            section(7) = Asc(Mid(StreamLL, 10, 1))
            ' Byte 11 is the status byte. Every branch below, including the generic one, puts it
            ' first in DataHL, followed by a semicolon.
            section(11) = Asc(Mid(StreamLL, 11, 1))
            ' Byte 12 is the received checksum. It is compared below with the sum of bytes 1 to
            ' 11.
            section(12) = Asc(Mid(StreamLL, 12, 1))


            '--------------
            chk1 = 0
            i = 1
            Do While i <= 11
                ' These are the same eleven bytes the send side sums, so the reordering above does
                ' not change the result.
                chk1 = (chk1 + section(i)) Mod 256
                i = i + 1
            Loop

            ' The expected size is 12 plus the low 16 bits of the length field, and the checksum
            ' is the sum of bytes 1 to 11 modulo 256. For example, a GET_MINUTIAE reply with
            ' length 0x190 must be 412 bytes.
            If Not (Len(StreamLL) = 12 + 256 * section(9) + section(10)) Or Not (section(12) = chk1) Then
                ' When this test fails, no branch below runs, and both outputs are cleared at the
                ' end.
                chk = False
            End If
            '------------------
        End If
        '---------
        If chk = True Then

            ' The command byte alone picks the decoding. Codes not listed below fall to the
            ' generic branch.
            ins = section(2)

            ' Each branch sets insHL before looking at the status. For any non-zero status, the
            ' result is still True with just the status and ";".
            If ins = &H5 Then
                insHL = strINSFP_FDA_GET_VERSION
                DataHL = b2h(section(11)) & ";"
                ' A non-zero status leaves chk True and returns only the status and ";". Callers
                ' must read the status before using any data.
                If section(11) = 0 Then
                    ' A successful GET_VERSION reply must carry no payload. Any extra bytes make
                    ' the function return False even though the checksum passed.
                    If Len(StreamLL) = 12 Then
                        ' Both params come back as 8 hex chars, param1 first, each high byte
                        ' first.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4)) & b2h(section(5)) & b2h(section(6))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H10 Then
                ' DEVICE_TEST returns only the status, whatever payload the frame holds. The same
                ' applies to codes 22, 23, 25, 71, 76 and D0.
                insHL = strINSFP_FDA_DEVICE_TEST
                DataHL = b2h(section(11)) & ";"

            ElseIf ins = &H16 Then
                insHL = strINSFP_FDA_EXP_AUTOTUNING
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' EXP_AUTOTUNING returns both params as 8 hex chars. This is the same
                        ' shape GET_EXP returns and SET_EXP takes.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4)) & b2h(section(5)) & b2h(section(6))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H22 Then
                insHL = strINSFP_FDA_SET_EXP
                DataHL = b2h(section(11)) & ";"

            ElseIf ins = &H23 Then
                insHL = strINSFP_FDA_SET_GAIN
                DataHL = b2h(section(11)) & ";"

            ElseIf ins = &H24 Then
                insHL = strINSFP_FDA_SET_TIME
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' SET_TIME adds nothing after the semicolon on success. The only check is
                        ' that the reply has no payload.
                        DataHL = DataHL & ""
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H25 Then
                insHL = strINSFP_FDA_SET_SECU_LEVEL
                DataHL = b2h(section(11)) & ";"

            ElseIf ins = &H40 Then
                insHL = strINSFP_FDA_GET_MINUTIAE
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    ' The 400 payload bytes become 800 hex chars after the semicolon.
                    If Len(StreamLL) = 12 + 400 Then
                        For i = 1 To 400
                            ' Payload bytes start at stream position 13, right after the 12-byte
                            ' header.
                            DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + i, 1)))
                        Next i
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H41 Then
                insHL = strINSFP_FDA_GET_GAIN
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' The gain comes back in the low byte of param1, the same place SET_GAIN
                        ' puts it.
                        DataHL = DataHL & b2h(section(4))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H42 Then
                insHL = strINSFP_FDA_GET_EXP
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' GET_EXP returns param1 then param2, each high byte first. The result can
                        ' be passed back to SET_EXP unchanged, provided the values are within its
                        ' limits.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4)) & b2h(section(5)) & b2h(section(6))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H44 Then
                insHL = strINSFP_FDA_GET_TIME
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 + 12 Then
                        ' The 12 time bytes after the header become the 14 decimal digits that
                        ' SET_TIME accepts.
                        DataHL = DataHL & TimeinfoLL2TimeinfoHL(Mid(StreamLL, 12 + 1, 12))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H45 Then
                insHL = strINSFP_FDA_GET_SECU_LEVEL
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' Both levels come back as the low bytes of param1 and param2, mirroring
                        ' how SET_SECU_LEVEL sends them.
                        DataHL = DataHL & b2h(section(4)) & b2h(section(6))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H55 Then
                insHL = strINSFP_FDA_FP_VERIFY
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' Only param1 is returned, as 4 hex chars with the high byte first.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H70 Then
                insHL = strINSFP_FDA_DB_GET_RECCOUNT
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' The record count comes from param1, as 4 hex chars with the high byte
                        ' first.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H71 Then
                insHL = strINSFP_FDA_DB_ADD_REC
                DataHL = b2h(section(11)) & ";"

            ElseIf ins = &H72 Then
                insHL = strINSFP_FDA_DB_DELETE_REC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' DELETE_REC echoes param1 in the same 4-char form that it was sent with.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H73 Then
                insHL = strINSFP_FDA_DB_GET_REC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    ' A record payload is 816 bytes, the same layout DB_ADD_REC sends. It holds a
                    ' 2-byte ID stored low byte first, 2 more bytes, 800 template bytes and 12
                    ' time bytes.
                    If Len(StreamLL) = 12 + 816 Then

                        ' Taking byte 14 before byte 13 puts the ID back in high-byte-first order,
                        ' matching the 4 hex chars DB_ADD_REC takes.
                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 13 + 1, 1)))
                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + 1, 1)))

                        For i = 1 To 800
                            ' Template bytes are stream positions 17 to 816, after the ID and the
                            ' two bytes that follow it.
                            DataHL = DataHL & b2h(Asc(Mid(StreamLL, 15 + 1 + i, 1)))
                        Next

                        ' The last 12 bytes, positions 817 to 828, are the time block.
                        DataHL = DataHL & TimeinfoLL2TimeinfoHL(Mid(StreamLL, 12 + 804 + 1, 12))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H74 Then
                insHL = strINSFP_FDA_DB_GET_FIRSTREC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    ' The text after the semicolon has the same layout as the ID, template and
                    ' time that DB_ADD_REC takes after its 2-char flag.
                    If Len(StreamLL) = 12 + 816 Then

                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 13 + 1, 1)))
                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + 1, 1)))

                        For i = 1 To 800
                            DataHL = DataHL & b2h(Asc(Mid(StreamLL, 15 + 1 + i, 1)))
                        Next

                        DataHL = DataHL & TimeinfoLL2TimeinfoHL(Mid(StreamLL, 12 + 804 + 1, 12))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H75 Then
                insHL = strINSFP_FDA_DB_GET_NEXTREC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    ' Codes 73, 74, 75 and 77 decode identically. Any change to the record layout
                    ' has to be made in all four branches.
                    If Len(StreamLL) = 12 + 816 Then

                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 13 + 1, 1)))
                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + 1, 1)))

                        For i = 1 To 800
                            DataHL = DataHL & b2h(Asc(Mid(StreamLL, 15 + 1 + i, 1)))
                        Next

                        DataHL = DataHL & TimeinfoLL2TimeinfoHL(Mid(StreamLL, 12 + 804 + 1, 12))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H76 Then
                insHL = strINSFP_FDA_DB_DELETE_ALL
                DataHL = b2h(section(11)) & ";"

            ElseIf ins = &H77 Then
                insHL = strINSFP_FDA_DB_GET_CURRENTREC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 + 816 Then
                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 13 + 1, 1)))
                        DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + 1, 1)))
                        For i = 1 To 800
                            DataHL = DataHL & b2h(Asc(Mid(StreamLL, 15 + 1 + i, 1)))
                        Next
                        DataHL = DataHL & TimeinfoLL2TimeinfoHL(Mid(StreamLL, 12 + 804 + 1, 12))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H80 Then
                insHL = strINSFP_FDA_DB_GET_LOGRECCOUNT
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' The log record count is decoded the same way as the database record
                        ' count, from param1.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H81 Then
                insHL = strINSFP_FDA_DB_GET_LOGREC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    ' A log record is 16 raw bytes, returned as 32 hex chars.
                    If Len(StreamLL) = 12 + 16 Then
                        For i = 1 To 16
                            DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + i, 1)))
                        Next i
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &H82 Then
                insHL = strINSFP_FDA_DB_DEL_ALLREC
                DataHL = b2h(section(11)) & ";"
                If section(11) = 0 Then
                    If Len(StreamLL) = 12 Then
                        ' DEL_ALLREC returns param1, high byte first, on success.
                        DataHL = DataHL & b2h(section(3)) & b2h(section(4))
                    Else
                        chk = False
                    End If
                End If

            ElseIf ins = &HD0 Then
                insHL = strINSFP_FDA_INSTANT_VERIFY
                DataHL = b2h(section(11)) & ";"

            Else
                ' Unknown codes return the status and then the first six header bytes, so the
                ' caller can see which command replied.
                insHL = strINSFP_FDA_GENERIC
                DataHL = b2h(section(11)) & ";"
                DataHL = DataHL & b2h(section(1))
                DataHL = DataHL & b2h(section(2))
                DataHL = DataHL & b2h(section(3)) & b2h(section(4))
                DataHL = DataHL & b2h(section(5)) & b2h(section(6))
                ' The length field has already been matched against the frame size above, so this
                ' loop copies every payload byte and stays within the string.
                payloadLen = Val("&H" & b2h(section(9)) & b2h(section(10)))
                For i = 1 To payloadLen
                    DataHL = DataHL & b2h(Asc(Mid(StreamLL, 12 + i, 1)))
                Next i

            End If

        End If

        ' On any failure both outputs are cleared, so no value the caller passed in survives a
        ' False result.
        If Not chk Then
            insHL = ""
            DataHL = ""
        End If

        ' The return value is the only success signal. When it is False, insHL and DataHL are
        ' empty.
        Return chk

    End Function


    ''' <summary>
    ''' Checks and decodes one FIM reply. The reply is a 25-byte header whose bytes 22-25 hold the
    ''' sum of bytes 2 to 21. When the length field is non-zero, that many payload bytes follow,
    ''' then a 4-byte payload sum. DataHL starts with the status as 8 hex chars and a semicolon. For
    ''' status 0 the parameter fields and payload follow.
    ''' </summary>
    Public Function FPRX_FIMStreamLL2InsDataHL(ByVal StreamLL As String, ByRef insHL As String, ByRef DataHL As String) As Boolean


        ' Any runtime error while decoding ends at the handler below, which returns False with
        ' both outputs empty.
        On Error GoTo FPRX_FIMStreamLL2InsDataHL_err


        Dim chk As Boolean
        ' Indexes 1 to 25 mirror the 25 header bytes, and index 0 is not used.
        Dim section(25) As Byte
        ' chk1 becomes the computed payload sum. chk2 first holds the computed header sum and is
        ' later reused for the received payload sum.
        Dim chk1, chk2, i, payloadSumPos As Long
        Dim sum As Long
        Dim ins, payloadLen As Long
        Dim part3, part2, part1 As Long
        Dim strTemp As String

        chk = True

        ' Shorter frames are rejected before the 25 header bytes are read by position.
        If Len(StreamLL) < 25 Then
            chk = False
        End If

        If chk = True Then

            section(1) = Asc(Mid(StreamLL, 1, 1))
            section(2) = Asc(Mid(StreamLL, 2, 1))
            section(3) = Asc(Mid(StreamLL, 3, 1))
            section(4) = Asc(Mid(StreamLL, 4, 1))
            section(5) = Asc(Mid(StreamLL, 5, 1))
            section(6) = Asc(Mid(StreamLL, 6, 1))
            section(7) = Asc(Mid(StreamLL, 7, 1))
            section(8) = Asc(Mid(StreamLL, 8, 1))
            section(9) = Asc(Mid(StreamLL, 9, 1))
            section(10) = Asc(Mid(StreamLL, 10, 1))
            section(11) = Asc(Mid(StreamLL, 11, 1))
            section(12) = Asc(Mid(StreamLL, 12, 1))
            section(13) = Asc(Mid(StreamLL, 13, 1))
            section(14) = Asc(Mid(StreamLL, 14, 1))
            section(15) = Asc(Mid(StreamLL, 15, 1))
            section(16) = Asc(Mid(StreamLL, 16, 1))
            section(17) = Asc(Mid(StreamLL, 17, 1))
            section(18) = Asc(Mid(StreamLL, 18, 1))
            section(19) = Asc(Mid(StreamLL, 19, 1))
            section(20) = Asc(Mid(StreamLL, 20, 1))
            section(21) = Asc(Mid(StreamLL, 21, 1))
            section(22) = Asc(Mid(StreamLL, 22, 1))
            section(23) = Asc(Mid(StreamLL, 23, 1))
            section(24) = Asc(Mid(StreamLL, 24, 1))
            section(25) = Asc(Mid(StreamLL, 25, 1))
            '-----------

            chk2 = 0

            i = 1
            Do While i <= 20
                ' Bytes 2 to 21 are summed, the same span the send side sums. The start byte is
                ' left out.
                chk2 = chk2 + section(1 + i)
                i = i + 1
            Loop

            ' A length field with either top byte set is rejected, so the payload length used
            ' below is at most 65535.
            If (section(14) <> 0) Or (section(15) <> 0) Then
                chk = False
            Else

                part3 = section(14) * 256
                part3 = part3 * 256
                part3 = part3 * 256
                part2 = section(15) * 256
                part2 = part2 * 256
                part1 = section(16) * 256
                ' With the top two bytes already known to be zero, only section(16) and
                ' section(17) contribute. For example, 01 90 gives 400.
                payloadLen = part3 + part2 + part1 + section(17)

                part3 = section(22) * 256
                part3 = part3 * 256
                part3 = part3 * 256
                part2 = section(23) * 256
                part2 = part2 * 256
                part1 = section(24) * 256
                ' The received header sum is rebuilt big-endian from bytes 22 to 25 and compared
                ' with chk2 below.
                sum = part3 + part2 + part1 + section(25)

                If payloadLen <> 0 Then

                    ' For example, a 10-byte payload makes the frame 25 + 10 + 4 = 39 bytes.
                    If (Not Len(StreamLL) = 25 + payloadLen + 4) Or (Not sum = chk2) Then
                        chk = False
                    End If

                ElseIf payloadLen = 0 Then

                    ' A reply with zero length has no payload checksum, so it must be exactly 25
                    ' bytes.
                    If (Not Len(StreamLL) = 25) Or (Not sum = chk2) Then
                        chk = False
                    End If

                End If

            End If

        End If

        ' payloadLen is still 0 when the header was rejected early. The payload sum is therefore
        ' only checked for frames whose header passed.
        If payloadLen <> 0 Then

            If chk = True Then

                chk1 = 0
                For i = 1 To payloadLen
                    ' The payload occupies positions 26 to 25 + payloadLen. Its sum is compared
                    ' with the 4 bytes that follow it.
                    chk1 = chk1 + (Asc(Mid(StreamLL, 25 + i, 1)))
                Next

                ' The payload sum sits in the last four bytes, positions 26 + payloadLen to 29 +
                ' payloadLen, high byte first.
                payloadSumPos = 25 + payloadLen + 4 - 3
                part3 = (Asc(Mid(StreamLL, payloadSumPos, 1))) * 256
                part3 = part3 * 256
                part3 = part3 * 256
                part2 = (Asc(Mid(StreamLL, payloadSumPos + 1, 1))) * 256
                part2 = part2 * 256
                part1 = (Asc(Mid(StreamLL, payloadSumPos + 2, 1))) * 256
                ' For a 10-byte payload the received sum sits at positions 36 to 39, the last four
                ' chars of the 39-byte frame.
                chk2 = part3 + part2 + part1 + Asc(Mid(StreamLL, payloadSumPos + 3, 1))
                If (Not chk2 = chk1) Then
                    chk = False
                End If

            End If
        End If

        If chk = True Then


            part3 = section(2) * 256
            part3 = part3 * 256
            part3 = part3 * 256
            part2 = section(3) * 256
            part2 = part2 * 256
            part1 = section(4) * 256
            ' The command number is rebuilt big-endian from bytes 2 to 5. Numbers without their
            ' own Case fall to Case Else.
            ins = part3 + part2 + part1 + section(5)

            ' Replies are matched by the command code echoed in bytes 2 to 5. FIM15HD and FIM16HD
            ' send codes 15 and 16 like the plain forms, so their replies come back under the
            ' plain names.
            Select Case ins

                Case &H1
                    insHL = strINSFP_FIM_R_CONNECTION
                    ' Only the lowest byte of the status field is used. The "000000" prefix keeps
                    ' the status 8 hex chars wide.
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        ' A success reply must be header-only here. A payload makes chk False even
                        ' though both checksums passed.
                        If Len(StreamLL) = 25 Then
                            ' A success reply without payload returns param1 and param2 as 16 hex
                            ' chars after the semicolon.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If


                Case &H2
                    insHL = strINSFP_FIM_SET_BAUDRATE
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If


                Case &H4
                    insHL = strINSFP_FIM_GET_VERSION2
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If


                Case &H11
                    insHL = strINSFP_FIM_VERIFY_FP
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        ' Only param1 is returned for this command.
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If

                Case &H12
                    insHL = strINSFP_FIM_IDENTIFY_FP
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                        ElseIf Len(StreamLL) = 39 Or Len(StreamLL) = 40 Then
                            ' Lengths 39 and 40 are 25 + 10 + 4 and 25 + 11 + 4, so the payload is
                            ' 10 or 11 bytes. It is appended as hex after param1.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If

                Case &H13

                    insHL = strINSFP_FIM_IDENTIFY_RID_FP
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                        ElseIf Len(StreamLL) = 39 Or Len(StreamLL) = 40 Then
                            ' This branch accepts the same two frame sizes as IDENTIFY_FP and
                            ' returns the same param1-plus-payload shape.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If

                Case &H15

                    insHL = strINSFP_FIM_INSTANT_MATCHING
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        ' A successful INSTANT_MATCHING reply must be header-only. param1 is the
                        ' only value returned.
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If


                Case &H16
                    insHL = strINSFP_FIM_GET_MINUTIAE
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                        ElseIf Len(StreamLL) = 429 Then
                            ' 429 is 25 + 400 + 4, a 400-byte payload, and 433 is 25 + 404 + 4, a
                            ' 404-byte payload. Both sizes produce param1 followed by the payload
                            ' hex.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        ElseIf Len(StreamLL) = 433 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If

                Case &H22

                    insHL = strINSFP_FIM_DELETE_FP
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            ' DELETE_FP returns both params as 16 hex chars. So do most setter
                            ' replies below.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H23

                    insHL = strINSFP_FIM_DELETE_ALL
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H24

                    insHL = strINSFP_FIM_SET_MASTER
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H26

                    insHL = strINSFP_FIM_LEAVE_MASTER_MODE
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If

                Case &H27

                    insHL = strINSFP_FIM_SET_MASTER_PASSWORD
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If

                Case &H30

                    insHL = strINSFP_FIM_GET_FP_LIST2
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                        ElseIf Len(StreamLL) > 25 Then
                            ' The list reply accepts any size above 25. The loop copies exactly
                            ' payloadLen bytes, which the size check above tied to the frame
                            ' length.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If


                Case &H2E

                    insHL = strINSFP_FIM_DELETE_MASTER_PASSWORD
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If


                Case &H2F

                    insHL = strINSFP_FIM_ENTER_MASTER_MODE2
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If


                Case &H31

                    insHL = strINSFP_FIM_GET_MASTER_LIST2
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                        ElseIf Len(StreamLL) > 25 Then
                            ' As with GET_FP_LIST2, any frame above 25 bytes is accepted, and its
                            ' payload is returned as hex after param1.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If


                Case &H33

                    insHL = strINSFP_FIM_REGISTER_FP
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H35

                    insHL = strINSFP_FIM_ADD_FP
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            ' ADD_FP returns only param1 on success, and the reply must have no
                            ' payload.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If

                Case &H40

                    insHL = strINSFP_FIM_SET_OPP_OPTION
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H41

                    insHL = strINSFP_FIM_GET_OPP_OPTION
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H42

                    insHL = strINSFP_FIM_SET_SECURITY_LEVEL
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H43

                    insHL = strINSFP_FIM_GET_SECURITY_LEVEL
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H44

                    insHL = strINSFP_FIM_SET_CAPTURE_OPTION
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H45

                    insHL = strINSFP_FIM_GET_CAPTURE_OPTION
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H4A

                    insHL = strINSFP_FIM_SET_CAPTURE_PERIOD
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H4B

                    insHL = strINSFP_FIM_GET_CAPTURE_PERIOD
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                Case &H65

                    insHL = strINSFP_FIM_SET_TIME
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                        Else
                            chk = False
                        End If
                    End If

                Case &H66

                    insHL = strINSFP_FIM_GET_TIME
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                        ElseIf Len(StreamLL) > 25 Then
                            ' The FIM time payload is returned as raw hex of any length. Unlike
                            ' the FDA GET_TIME reply, it is not converted to decimal digits.
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If

                Case &H68

                    insHL = strINSFP_FIM_GET_IMAGE_QUALITY
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                        Else
                            chk = False
                        End If
                    End If

                ' Unlisted command numbers land here with insHL "FIMFF", the same name the caller
                ' uses to build raw frames.
                Case Else

                    insHL = strINSFP_FIM_GENERIC
                    DataHL = "000000" & b2h(section(21)) & ";"
                    If section(21) = 0 Then
                        If Len(StreamLL) = 25 Then
                            ' Unknown commands also return the command code, so the caller can
                            ' tell which reply arrived.
                            DataHL = DataHL & b2h(section(2)) & b2h(section(3)) & b2h(section(4)) & b2h(section(5))
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))
                            strTemp = ""
                        ElseIf Len(StreamLL) > 25 Then
                            ' On this path the payload hex follows all three header fields:
                            ' command, param1 and param2.
                            DataHL = DataHL & b2h(section(2)) & b2h(section(3)) & b2h(section(4)) & b2h(section(5))
                            DataHL = DataHL & b2h(section(6)) & b2h(section(7)) & b2h(section(8)) & b2h(section(9))
                            DataHL = DataHL & b2h(section(10)) & b2h(section(11)) & b2h(section(12)) & b2h(section(13))

                            strTemp = ""
                            For i = 1 To payloadLen
                                strTemp = strTemp & b2h(Asc(Mid(StreamLL, 25 + i, 1)))
                            Next
                            DataHL = DataHL & strTemp
                        Else
                            chk = False
                        End If
                    End If


            End Select
        End If

        ' A failed size check inside a Case also clears both outputs here, even though that Case
        ' had already set insHL and DataHL.
        If Not chk Then
            insHL = ""
            DataHL = ""
        End If


        ' On the normal path the function value is assigned here, and Exit Function below returns
        ' it.
        FPRX_FIMStreamLL2InsDataHL = chk


        ' Exit Function keeps the success path from running into the error handler below.
        Exit Function

FPRX_FIMStreamLL2InsDataHL_err:
        ' The handler produces the same empty outputs as the normal failure path, so callers see a
        ' single shape for every failure.
        chk = False
        insHL = ""
        DataHL = ""

        FPRX_FIMStreamLL2InsDataHL = chk

    End Function

    ''' <summary>
    ''' Turns the 12-byte time block into the 14 decimal digits that TimeinfoHL2TimeinfoLL takes.
    ''' Digits 1-2 come from byte 5, digits 3-4 from byte 3 and digits 5-8 from bytes 1-2 as a year,
    ''' then bytes 7, 9 and 11 follow. The even bytes after each one-byte field are not read.
    ''' </summary>
    Private Function TimeinfoLL2TimeinfoHL(ByVal TimeinfoLL As String) As String
        Dim tempY As Integer
        Dim tempYHL As String
        Dim TimeinfoHL As String

        TimeinfoHL = ""

        ' Val reads b2h's hex back as a number, so the byte value itself is printed in decimal.
        ' For example, byte 1F gives "31".
        tempY = Val("&H" & b2h(Asc(Mid(TimeinfoLL, 5, 1))))
        ' Assigning the Integer gives a decimal string, so the output is decimal digits, not hex.
        tempYHL = tempY
        ' Padding to two digits keeps values below 10 aligned. For example, 7 becomes "07".
        While Len(tempYHL) < 2
            tempYHL = "0" + tempYHL
        End While
        TimeinfoHL = TimeinfoHL & tempYHL

        tempY = Val("&H" & b2h(Asc(Mid(TimeinfoLL, 3, 1))))
        tempYHL = tempY
        While Len(tempYHL) < 2
            tempYHL = "0" + tempYHL
        End While
        TimeinfoHL = TimeinfoHL & tempYHL

        ' Byte 2 is the high and byte 1 the low byte of the year. For example, bytes 34 12 give
        ' 4660.
        tempY = Val("&H" & b2h(Asc(Mid(TimeinfoLL, 2, 1))) & b2h(Asc(Mid(TimeinfoLL, 1, 1))))
        ' Two bytes can hold up to 65535, so a year field above 9999 produces 5 digits and makes
        ' the whole result one char longer.
        tempYHL = tempY
        While Len(tempYHL) < 4
            tempYHL = "0" + tempYHL
        End While
        TimeinfoHL = TimeinfoHL & tempYHL

        ' Bytes 7, 9 and 11 become digits 9 to 14, the last three two-digit fields.
        tempY = Val("&H" & b2h(Asc(Mid(TimeinfoLL, 7, 1))))
        tempYHL = tempY
        While Len(tempYHL) < 2
            tempYHL = "0" + tempYHL
        End While
        TimeinfoHL = TimeinfoHL & tempYHL

        tempY = Val("&H" & b2h(Asc(Mid(TimeinfoLL, 9, 1))))
        tempYHL = tempY
        While Len(tempYHL) < 2
            tempYHL = "0" + tempYHL
        End While
        TimeinfoHL = TimeinfoHL & tempYHL

        tempY = Val("&H" & b2h(Asc(Mid(TimeinfoLL, 11, 1))))
        tempYHL = tempY
        While Len(tempYHL) < 2
            tempYHL = "0" + tempYHL
        End While
        TimeinfoHL = TimeinfoHL & tempYHL

        ' For a block built by TimeinfoHL2TimeinfoLL from 14 valid digits, the same 14 digits come
        ' back, because each field is read from the byte it was written to.
        Return TimeinfoHL
    End Function

End Module
