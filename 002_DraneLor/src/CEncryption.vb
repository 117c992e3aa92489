''' <summary>
''' Reversibly scrambles text. Encrypt turns each character into hex digits with StringToHex, then
''' shifts every digit's character code by a seed. Decrypt undoes the shift and rebuilds the text
''' with HexToString, so both calls need the same seed. Either returns an empty string when an error
''' is raised in its loop. Binary and octal converters alongside are built the same way, from bit
''' masks.
''' </summary>
<System.Runtime.InteropServices.ProgIdAttribute("CEncryption_NET.CEncryption")> _
Public Class CEncryption

    Public Function Encrypt(ByVal myString, ByVal mySeed) As String
        On Error GoTo HandleErrors
        Dim sString, sChar As String
        Dim nChar As Short
        Dim eString As String
        Dim lenstr, ct As Integer

        ' Worked example: "A" (code 65) becomes "41", and with seed 3, "4" (52) becomes "7" (55)
        ' and "1" (49) becomes "4" (52), giving "74".
        sString = StringToHex(myString, Len(myString))
        lenstr = Len(sString)
        eString = ""
        For ct = 1 To lenstr
            sChar = Mid(sString, ct, 1)
            nChar = Asc(sChar)
            nChar = nChar + mySeed
            eString = eString & Chr(nChar)
        Next ct

' This is reached by falling through after the loop, when Err.Number is 0 and the result stands,
' or by an error, which replaces the result with an empty string.
HandleErrors:
        If Err.Number <> 0 Then eString = ""
        Encrypt = eString
    End Function

    Public Function Decrypt(ByVal myString, ByVal mySeed) As String
        On Error GoTo HandleErrors
        Dim sChar As String
        Dim nChar As Short
        Dim eString As String
        Dim lenstr, ct As Integer

        lenstr = Len(myString)
        eString = ""
        For ct = 1 To lenstr
            sChar = Mid(myString, ct, 1)
            nChar = Asc(sChar)
            nChar = nChar - mySeed
            eString = eString & Chr(nChar)
        Next ct

HandleErrors:
        If Err.Number <> 0 Then eString = ""
        ' Continuing the example, "74" with seed 3 gives back "41", which HexToString turns into
        ' "A".
        Decrypt = HexToString(eString, Len(eString))
    End Function

    Private Function StringToBinary(ByVal myString, ByVal maxlength) As String
        Dim bExp As Short
        Dim ctstr, ctbin As Integer
        Dim sExp, sString, bString, sRev As String
        Dim maskedBits As Short
        Dim ctExp As Integer

        bString = ""
        sRev = ""

        For ctstr = 1 To maxlength
            bExp = 1
            sExp = Asc(Mid(myString, ctstr, 1))
            ' Bits are tested from mask 1 up to 128, and each is prepended, so one character's
            ' bits read high bit first.
            For ctExp = 1 To 8
                maskedBits = sExp And bExp
                If maskedBits > 0 Then
                    bString = 1 & bString
                Else
                    bString = 0 & bString
                End If
                bExp = bExp * 2
            Next ctExp
            sString = bString
            sString = Rev(sString)
            sRev = sString
        Next ctstr
        StringToBinary = sRev

    End Function

    Private Function BinaryToString(ByVal myString, ByVal maxlength) As String
        Dim ctstr, ctExp As Integer
        Dim sExp, bString As String
        Dim bExp As Short
        Dim Flag0, nChar As Short

        bString = ""
        nChar = 128
        sExp = ""
        bExp = 0

        ' Each eight-character group is complemented by Rev and read high bit first with weights
        ' 128 down to 1, so "10111110" becomes "01000001", which is 65, "A".
        For ctstr = 1 To Len(myString) Step 8
            sExp = Rev(Mid(myString, ctstr, 8))
            For ctExp = 1 To 8
                bExp = bExp + Mid(sExp, ctExp, 1) * nChar
                nChar = nChar / 2
            Next ctExp
            nChar = 128
            bString = bString & Chr(bExp)
            bExp = 0

        Next ctstr
        BinaryToString = bString
    End Function

    Private Function StringToOctal(ByVal myString, ByVal maxlength) As String
        Dim bExp As Short
        Dim ctstr, ctoct As Integer
        Dim sString, bString As String
        Dim sExp As Short
        Dim maskedBits As Short
        Dim ctExp As Integer
        Dim oString As String

        bString = ""
        sString = ""
        oString = ""

        ' Three octal digits per character, lowest first: masks 7, 56 and 448 pick each 3-bit
        ' group, and 7 * masked / mask scales it back to 0–7, so 65 gives 1, 0, 1, written "101".
        For ctstr = 1 To maxlength
            bExp = 7
            sExp = Asc(Mid(myString, ctstr, 1))
            For ctExp = 1 To 3
                maskedBits = sExp And bExp
                If maskedBits > 0 Then
                    sString = 7 * maskedBits / bExp & sString
                Else
                    sString = 0 & sString
                End If
                bExp = bExp * 8
            Next ctExp
            oString = oString & sString
            sString = ""
        Next ctstr
        StringToOctal = oString

    End Function

    Private Function OctalToString(ByVal myString, ByVal maxlength) As String
        Dim bExp As Short
        Dim ctstr, ctExp As Integer
        Dim sExp, sString, sOctal As String
        sString = ""
        bExp = 64
        Dim oExp, Flag0 As Short

        ' Reads three digits at a time with weights 64, 8 and 1, so "101" gives 65.
        For ctstr = 1 To Len(myString) Step 3
            sExp = Mid(myString, ctstr, 3)
            For ctExp = 1 To 3
                oExp = oExp + Mid(sExp, ctExp, 1) * bExp
                bExp = bExp / 8
            Next ctExp
            bExp = 64
            sString = sString & Chr(oExp)
            oExp = 0
        Next ctstr
        OctalToString = sString

    End Function

    Private Function StringToHex(ByVal myString, ByVal maxlength) As String
        Dim bExp As Short
        Dim ctstr, ctHex As Integer
        Dim sString, bString As String
        Dim sExp As Short
        Dim maskedBits As Short
        Dim ctExp As Integer
        Dim hString, myHex(6) As String

        bString = ""
        sString = ""
        hString = ""
        myHex(0) = "A"
        myHex(1) = "B"
        myHex(2) = "C"
        myHex(3) = "D"
        myHex(4) = "E"
        myHex(5) = "F"

        For ctstr = 1 To maxlength
            ' Masks 15 and then 240 select the low and high nibble, and 15 * masked / mask scales
            ' each back to 0–15. For 65 the masked values are 1 and 64, i.e. digits 1 and 4,
            ' prepended into "41".
            bExp = 15
            ' A character that one byte of the code page cannot hold goes as U and its four hex digits.
            If Asc(Mid(myString, ctstr, 1)) > 255 OrElse Chr(Asc(Mid(myString, ctstr, 1))) <> Mid(myString, ctstr, 1) Then
                ' A character with code &H263A is written "U263A", and the "000" padding keeps the
                ' field at four digits for codes below &H1000.
                hString = hString & "U" & Right("000" & Hex(AscW(Mid(myString, ctstr, 1))), 4)
                Continue For
            End If
            sExp = Asc(Mid(myString, ctstr, 1))
            For ctExp = 1 To 2
                maskedBits = sExp And bExp
                Dim digitValue As Short = 15 * maskedBits / bExp
                If digitValue < 10 Then
                    sString = digitValue & sString
                Else
                    ' Digits 10–15 become the letters A–F from myHex; Hex in the branch above is
                    ' also upper case, which is what HexToString matches.
                    sString = myHex(digitValue - 10) & sString
                End If
                bExp = bExp * 16
            Next ctExp
            hString = hString & sString
            sString = ""
        Next ctstr
        StringToHex = hString

    End Function

    Private Function HexToString(ByVal myString, ByVal maxlength) As String
        Dim bExp As Short
        Dim ctstr, ctHex As Integer
        Dim sExp, sString, hString As String
        sString = ""
        bExp = 16
        Dim hExp, Eval0, digitValue As Short

        For ctstr = 1 To Len(myString) Step 2
            sExp = Mid(myString, ctstr, 2)
            ' A "U" field spans five characters: the four digits after U are read as one UTF-16
            ' code, and adding 3 to the loop's Step 2 moves past all five.
            If Left(sExp, 1) = "U" Then
                sString = sString & ChrW(CInt("&H" & Mid(myString, ctstr + 1, 4)))
                ctstr = ctstr + 3
                Continue For
            End If
            For ctHex = 1 To 2
                Select Case Mid(sExp, ctHex, 1)
                    Case "A"
                        digitValue = 10
                    Case "B"
                        digitValue = 11
                    Case "C"
                        digitValue = 12
                    Case "D"
                        digitValue = 13
                    Case "E"
                        digitValue = 14
                    Case "F"
                        digitValue = 15
                    Case Else
                        digitValue = Val(Mid(sExp, ctHex, 1))
                End Select
                hExp = hExp + (digitValue * bExp)
                bExp = bExp / 16
            Next ctHex
            bExp = 16
            sString = sString & Chr(hExp)
            hExp = 0
        Next ctstr
        HexToString = sString

    End Function

    Private Function HexOctal(ByVal myString, ByVal maxlength) As String
        'Not needed.
        HexOctal = ""
    End Function

    Private Function RevBin(ByVal myString, ByVal maxlength) As String
        'Not needed.
        RevBin = ""
    End Function

    ''' <summary>
    ''' Complements rather than reverses: each of the first eight characters becomes "0" if it is
    ''' "1" and "1" otherwise, so "01000001" gives "10111110".
    ''' </summary>
    Private Function Rev(ByVal mybinary)
        Dim sbin, sString As String
        Dim ctExp As Integer

        sString = ""
        For ctExp = 1 To 8
            sbin = Mid(mybinary, ctExp, 1)
            If sbin = 1 Then
                sbin = 0
            Else
                sbin = 1
            End If
            sString = sString & sbin
        Next ctExp
        Rev = sString

    End Function

End Class
