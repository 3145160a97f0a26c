' Encrypts and decrypts record buffers with RijndaelManaged using a 256-bit block and PKCS7
' padding, and holds shared string, hex and array helpers. EncrRec and DecrRec frame a record as a
' 4-byte length followed by ciphertext; both go through TransBlock, whose -10 failure code they
' turn into exceptions carrying _EncrMsg. Both directions share _WorkBuff, _RM, _Key and _IV, so a
' record decrypts only with the key and IV it was encrypted with.
Partial Public Class ISAMFile

    Private Sub EncrRec(ByRef inBuff As Byte(), inLen As Int32)
        Dim EncrLen As Int32
        Dim rc As Int32

        rc = EncrBlock(inBuff, inLen, _WorkBuff, EncrLen, _RM, _Key, _IV)
        If rc <> 0 Then
            Throw New Exception("Encrypt error:" & _EncrMsg)
        End If
        ' PKCS7 always pads, so EncrLen is inLen rounded up to the next multiple of 32: a 40-byte
        ' record becomes 64 bytes, and inBuff then needs room for 68.
        Dim tB As Byte() = BitConverter.GetBytes(EncrLen)

        ' The length prefix overwrites the first 4 bytes and the ciphertext follows, replacing the
        ' plaintext in place.
        Array.Copy(tB, 0, inBuff, 0, tB.Length)
        Array.Copy(_WorkBuff, 0, inBuff, tB.Length, EncrLen)
    End Sub
    Private Function DecrRec(inBuff As Byte()) As Byte()
        If inBuff.Length < 4 Then
            Throw New Exception("Decrypt error:Data too Short (<4)")
        End If
        ' The prefix is read in the byte order BitConverter.GetBytes wrote it, and at least that
        ' many bytes must follow it.
        Dim l As Int32 = BitConverter.ToInt32(inBuff, 0)
        If inBuff.Length < 4 + l Then
            Throw New Exception("Decrypt error:Data too Short")
        End If
        Dim tB As Byte() = New Byte(l - 1) {}
        Array.Copy(inBuff, 4, tB, 0, l)

        Dim outL As Int32
        Dim rc As Int32 = DecrBlock(tB, l, _WorkBuff, outL, _RM, _Key, _IV)
        If rc <> 0 Then
            Throw New Exception("Decrypt error:" & _EncrMsg)
        End If
        ' An empty decrypted result comes back as Nothing rather than an empty array.
        If outL = 0 Then
            Return Nothing
        End If
        Dim outBuff As Byte() = New Byte(outL - 1) {}
        Array.Copy(_WorkBuff, outBuff, outL)

        Return outBuff
    End Function

    Private Function EncrBlock(ByRef inBuff() As Byte, ByRef inLen As Int32,
               ByRef outBuff() As Byte, ByRef outLen As Int32,
                inRM As System.Security.Cryptography.RijndaelManaged, inKey() As Byte, inIV() As Byte) As Int32
        Return TransBlock(inBuff, inLen, outBuff, outLen, inRM, inKey, inIV, True)
    End Function

    Private Function DecrBlock(ByRef inBuff() As Byte, ByRef inLen As Int32,
               ByRef outBuff() As Byte, ByRef outLen As Int32,
                inRM As System.Security.Cryptography.RijndaelManaged, inKey() As Byte, inIV() As Byte) As Int32
        Return TransBlock(inBuff, inLen, outBuff, outLen, inRM, inKey, inIV, False)
    End Function

    Private Function TransBlock(ByRef inBuff() As Byte, ByRef inLen As Int32,
               ByRef outBuff() As Byte, ByRef outLen As Int32,
                inRM As System.Security.Cryptography.RijndaelManaged, inKey() As Byte, inIV() As Byte, EncrDecr As Boolean) As Int32
        Dim rc As Int32

        Dim CBE As System.Security.Cryptography.ICryptoTransform
        Dim TransBuff As Byte()
        Try
            ' Block size and padding are reset on the shared instance on every call, so both
            ' directions use the same settings.
            inRM.BlockSize = 256
            inRM.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            If EncrDecr Then
                CBE = inRM.CreateEncryptor(inKey, inIV)
            Else
                CBE = inRM.CreateDecryptor(inKey, inIV)
            End If

            TransBuff = CBE.TransformFinalBlock(inBuff, 0, inLen)
            CBE.Dispose()
            CBE = Nothing
        Catch ex As Exception
            If Not CBE Is Nothing Then CBE.Dispose()
            ' Any failure returns -10 with its message in _EncrMsg; success leaves rc at 0.
            rc = -10
            _EncrMsg = ex.Message
            Return rc
        End Try

        ' This copy is outside the Try, so outBuff must already be as long as the result or the
        ' exception reaches the caller.
        Array.Copy(TransBuff, 0, outBuff, 0, TransBuff.Length)
        outLen = TransBuff.Length

        Return rc
    End Function

    ''' <summary>
    ''' Header for a data record: previous and next links, one node RBA per index, and the RRN.
    ''' IndexUB -1 leaves NodeRBA as Nothing; otherwise every slot starts at -1, the value this code
    ''' uses for no link.
    ''' </summary>
    Friend Class DataHdrRec
        Public PrevRBA As Int64
        Public NextRBA As Int64
        Public NodeRBA As Int64()
        Public RRN As Int64
        Public Sub New(IndexUB As Int32)
            If IndexUB = -1 Then
                NodeRBA = Nothing
                Exit Sub
            End If
            ReDim NodeRBA(IndexUB)
            For Idx As Int32 = 0 To NodeRBA.Length - 1
                NodeRBA(Idx) = -1
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Returns "" when valid, otherwise a message. With MinusOK a leading "-" is skipped only if
    ''' more characters follow, so "-12" passes while "-" and "1-2" fail.
    ''' </summary>
    Friend Shared Function CheckDigits(inString As String, Optional MinusOK As Boolean = False) As String
        Const BalVal As String = "Value must be [-]digits 0-9."
        Const WholeVal As String = "Value must be digits 0-9."

        Dim BadStat As String

        If MinusOK Then
            BadStat = BalVal
        Else
            BadStat = WholeVal
        End If
        If inString = "" Then
            Return "Value cannot be blank."
        End If
        For Ctr As Int32 = 1 To Len(inString)
            If Ctr = 1 Then
                If MinusOK Then
                    If Mid(inString, 1, 1) = "-" Then
                        If inString.Length = 1 Then
                            Return BadStat
                        End If
                        Continue For
                    End If
                End If
            End If
            If InStr("0123456789", Mid(inString, Ctr, 1)) = 0 Then
                Return BadStat
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Validates input for StrToHex: non-blank, even length, and every upper-cased character found
    ''' in _hexDigits; "0a1" fails on length.
    ''' </summary>
    Friend Shared Function CheckHexDigits(inV As String) As String
        If inV = "" Then
            Return "Value cannot be blank."
        End If
        If inV.Length Mod 2 <> 0 Then
            Return "Value length must be a multiple of 2."
        End If
        For Ctr As Int32 = 1 To inV.Length
            If InStr(_hexDigits, UCase(Mid(inV, Ctr, 1))) = 0 Then
                Return "Value must be hex digits (0-9, A-F)."
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Each character pair becomes one byte: the first character's zero-based position in
    ''' _hexDigits times 16, plus the second's. Input should pass CheckHexDigits first.
    ''' </summary>
    Friend Shared Function StrToHex(inV As String) As Byte()
        Dim OutV As Int32
        Dim OutPB As Int32
        Dim tOutV As Int32
        Dim outB As Byte()

        If inV Is Nothing Then
            Return Nothing
        End If
        If inV = "" Then
            Return Nothing
        End If
        outB = New Byte(CInt(inV.Length / 2 - 1)) {}
        OutPB = 1
        For OutV = 1 To CInt(inV.Length / 2)
            tOutV = InStr(_hexDigits, UCase(Mid(inV, OutPB, 1))) - 1
            tOutV *= 16
            OutPB += 1
            tOutV += InStr(_hexDigits, UCase(Mid(inV, OutPB, 1))) - 1

            outB(OutV - 1) = CByte(tOutV)
            OutPB += 1
        Next
        Return outB
    End Function

    ''' <summary>
    ''' Each byte splits into byte \ 16 and the remainder, and each half is written as the
    ''' _hexDigits character at that position, two characters per byte.
    ''' </summary>
    Friend Shared Function HexToStr(inV() As Byte) As String
        Dim RetStr As String
        Dim N1 As Int32

        If inV Is Nothing Then
            Return ""
        End If

        For Ctr As Int32 = 0 To UBound(inV)
            N1 = CInt(Int(inV(Ctr) / 16))
            RetStr &= Mid(_hexDigits, N1 + 1, 1)
            N1 = inV(Ctr) - (N1 * 16)
            RetStr &= Mid(_hexDigits, N1 + 1, 1)
        Next
        Return RetStr
    End Function

    ''' <summary>
    ''' Zeros are prefixed and the rightmost inLen characters kept, so longer values lose leading
    ''' digits: 123456 with inLen 4 gives "3456".
    ''' </summary>
    Friend Shared Function ZeroFill(inVal As Int32, inLen As Int32) As String
        Return Microsoft.VisualBasic.Right(ConstZeros & inVal, inLen)
    End Function
    Friend Shared Function ZeroFill(inDec As Decimal, inLen As Int32) As String
        Return Microsoft.VisualBasic.Right(Mid(ConstZeros, 1, inLen) & inDec, inLen)
    End Function
    Friend Shared Function ZeroFill(inVal As String, inLen As Int32) As String
        Return Microsoft.VisualBasic.Right(Mid(ConstZeros, 1, inLen) & inVal, inLen)
    End Function

    ''' <summary>
    ''' Pads with spaces or truncates to exactly inSize characters: "abc" with 5 gives "abc  ".
    ''' </summary>
    Friend Shared Function BlankPad(inVal As String, Optional inSize As Int32 = 32) As String
        Return Mid(inVal & Space(inSize), 1, inSize)
    End Function

    Friend Shared Sub AddMsg(ByRef outVal As String, inVal As String, Optional inDelim As String = vbCrLf)
        If outVal <> "" Then
            outVal &= inDelim
        End If
        outVal &= inVal
    End Sub

    ''' <summary>
    ''' Grows the array by one element per call; Nothing starts a one-element array.
    ''' </summary>
    Friend Shared Sub AddInt32(ByRef outVal As Int32(), inVal As Int32)
        If outVal Is Nothing Then
            ReDim outVal(0)
        Else
            ReDim Preserve outVal(outVal.Length)
        End If
        outVal(UBound(outVal)) = inVal
    End Sub

    ''' <summary>
    ''' Length is late-bound on any array, and Nothing counts as empty: -1 here, 0 in ArrLength.
    ''' </summary>
    Friend Shared Function ArrUBound(inArr As Object) As Int32
        If inArr Is Nothing Then
            Return -1
        End If
        Return inArr.Length - 1
    End Function

    Friend Shared Function ArrLength(inArr As Object) As Int32
        If inArr Is Nothing Then
            Return 0
        End If
        Return inArr.Length
    End Function

End Class
