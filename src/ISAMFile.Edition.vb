Imports System.IO

Partial Public Class ISAMFile

#Region " *** Private/Friend Only Declaration Section ***"


#End Region

#Region " *** Private Sub Section ***"
    ''' <summary>
    ''' Reads the first ("F"), last ("L") or a given RRN ("R") record into DataValue, optionally
    ''' leaving it locked. The header lock is held while the record position is chosen. It is
    ''' released while waiting for the data lock, so other users of the file can proceed. It is
    ''' taken again before the data is read. Every path leaves through UnlockExit, which always
    ''' releases the header.
    ''' </summary>
    Private Sub GetFLRSeq(ByRef DataValue As System.Data.DataRow, _
                                ByVal inFL As String, ByVal IndexNum As Integer, _
                                ByVal RecLock As ISAMRecLock, Optional ByVal inRRN As Long = -1)
        Dim DHdr As DataHdrRec
        Dim RBA As Long

        ' The status starts as not OK; only the success path near the end sets OK and RRN.
        InitStatus()

        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Exit Sub
        End If
        Dim RetMsg As String
        RetMsg = CheckDataRow(DataValue)
        If RetMsg <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = RetMsg
            Exit Sub
        End If
        RetMsg = SetRecLock(RecLock)
        If RetMsg <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = RetMsg
            Exit Sub
        End If
        ' Drops any data record lock left from an earlier read, so this call never holds two
        ' record locks at once.
        UnlockDataRec() 'make sure a record is not currently locked

        ' The deadline is set once before the retry loop, so all retries share one waiting budget
        ' instead of restarting it on each pass.
        SetDataLockExpTime()
        Dim RecLocked As Boolean
        RecLocked = False
        ' Each pass relocks the header, because a pass that waited for the data lock released it.
        ' The record position is chosen again in case the file changed meanwhile.
        Do
            RetMsg = GetLockHdr()
            If RetMsg <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = RetMsg
                GoTo UnlockExit
            End If
            Try
                ' FData of -1 means the file holds no data records; the cursor is reset to "B" and
                ' no row is read.
                If _HdrDyn.FData = -1 Then
                    Call SetFLNPStat(inFL)
                    ResetCur("B")
                    GoTo UnlockExit
                End If
                Select Case inFL
                    Case "F"
                        RBA = _HdrDyn.FData
                    Case "L"
                        RBA = _HdrDyn.LData
                    Case "R"
                        RBA = GetRRNSegRBA(inRRN)
                End Select
                ' An RRN with no segment entry yields -1 and is reported through SetFLNPStat like
                ' an empty file.
                If RBA = -1 Then
                    Call SetFLNPStat(inFL)
                    GoTo UnlockExit
                End If
                DHdr = ReadDataHdr(RBA)
            Catch ex As Exception
                RetMsg = ex.Message
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = RetMsg
                GoTo UnlockExit
            End Try
            ' Without a record lock the loop ends at once, keeping the header lock for the read
            ' below.
            If RecLock = ISAMRecLock.No Then Exit Do
            'Unlock the Hdr 
            UnlockHdr()
            Try
                RecLocked = LockDataRec(RBA)
            Catch ex As Exception
                RetMsg = "Data lock error: " & ex.Message
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = RetMsg
                GoTo UnlockExit
            End Try
            ' On failure the code sleeps _LockWaitInt and tries again, until Date.Now passes the
            ' deadline; then it reports ResourceLocked instead of MiscErr.
            If RecLocked Then
                Exit Do
            Else 'already locked
                If Date.Now > _DataLockExpTime Then
                    RetMsg = "Cannot lock data record."
                    _status.ErrNum = ISAMErrNum.ResourceLocked
                    _status.ResourceLocked = True
                    _status.ErrStr = RetMsg
                    GoTo UnlockExit
                Else
                    Threading.Thread.Sleep(_LockWaitInt)
                End If
            End If
        Loop
        ' Only the locking path reaches here with the header released, so the header is locked
        ' again before the data is read.
        If Not _hdrLocked Then
            RetMsg = GetLockHdr()
            If RetMsg <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = RetMsg
                GoTo UnlockExit
            End If
        End If
        Try
            Call GetDataValue(RBA, DataValue)
            Call SetHoldRow(DataValue)
            Call ResetCur("")
            ' DHdr was read under the header lock in the last loop pass, so this RRN matches the
            ' record at RBA.
            _lastRRN = DHdr.RRN
        Catch ex As Exception
            UnlockDataRec()
            RetMsg = ex.Message
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = RetMsg
            GoTo UnlockExit
        End Try
        _status.RRN = _lastRRN
        _status.OK = True
' With no record lock requested, any data lock is released here. With a lock requested, the record
' stays locked for the caller after a successful read.
UnlockExit:
        If RecLock = ISAMRecLock.No Then Call UnlockDataRec()
        UnlockHdr()

    End Sub

    ''' <summary>
    ''' Starting at inRRN, steps toward the last RRN ("N") or the first ("P") and returns the RBA of
    ''' the first RRN that has a segment entry. For example, with RRNs 1 to 10, inRRN 4, direction
    ''' "N" and no entry for 4, the RBA of RRN 5 is returned.
    ''' </summary>
    Private Function FindRRN(ByVal inNP As String, ByVal inRRN As Long) As Long
        ' Move to a Logical Record by the RRN. Inoperable if RRN is not unique
        Dim FirstRRN As Long
        Dim LastRRN As Long
        Dim curRRN As Long
        Dim RBA As Long

        ' The range bounds come straight from the first and last data records, so this relies on
        ' FData and LData being valid positions.
        Dim DHdr As DataHdrRec = ReadDataHdr(_HdrDyn.FData)
        FirstRRN = DHdr.RRN
        DHdr = ReadDataHdr(_HdrDyn.LData)
        LastRRN = DHdr.RRN

        Select Case inNP
            Case "N" 'Read Next
                'See if eof has been reached.
                If inRRN > LastRRN Then
                    Return -1
                End If
                For curRRN = inRRN To LastRRN
                    RBA = GetRRNSegRBA(curRRN)
                    If RBA <> -1 Then
                        Return RBA
                    End If
                Next

            Case "P" 'Read Previous
                'See if bof has been reached.
                If inRRN < FirstRRN Then
                    Return -1
                End If
                For curRRN = inRRN To FirstRRN Step -1
                    RBA = GetRRNSegRBA(curRRN)
                    If RBA <> -1 Then
                        Return RBA
                    End If
                Next

        End Select
        ' Reached when no RRN in the range has an entry, or when inNP is neither "N" nor "P".
        Return -1

    End Function

    ''' <summary>
    ''' Keeps the in-memory root and the dynamic header's RootRBA for the index in step; a Nothing
    ''' node stores -1. It always returns "".
    ''' </summary>
    Private Function SetRoot(ByVal inNode As ISAMNode, ByVal IndexNum As Integer) As String
        _root(IndexNum) = inNode
        If _root(IndexNum) IsNot Nothing Then
            _HdrDyn.RootRBA(IndexNum) = inNode.RBA
        Else
            _HdrDyn.RootRBA(IndexNum) = -1
        End If
        Return ""
    End Function

    ''' <summary>
    ''' With no node, only the key status is recorded and _lastKey and _lastRRN keep their old
    ''' values. With a node, the key and RRN are recorded and _lastKeyStat is left as it was.
    ''' </summary>
    Private Sub SetLastKey(ByVal n As ISAMNode, ByVal LastKeyStat As String, ByVal LastRRN As Long)
        Call ResetCur("")
        If n Is Nothing Then
            _lastKeyStat = LastKeyStat
        Else
            _lastKey = n.KeyValue
            _lastRRN = LastRRN
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the file header from the current static header settings: encryption, IV, key, table
    ''' name, MaxLenErr, release and RRN segment size. It then rereads both headers, so the
    ''' in-memory state matches the file. An error string stops the sequence at the first step that
    ''' fails.
    ''' </summary>
    Private Function ResetFile() As String
        Try
            ResetHdr()
        Catch ex As Exception
            Return "Error resetting header: " & ex.Message
        End Try
        ' Rel stays Nothing when no release string is stored.
        Dim Rel As Version
        If _HdrStc.AppRelease <> "" Then
            Rel = New Version(_HdrStc.AppRelease)
        End If
        Dim RetStr As String = InitFileHeader(_HdrStc.Encr, _HdrStc.AESIV, _HdrStc.AESKey, _
                                              _HdrStc.TableName, _HdrStc.MaxLenErr, Rel, _
                                              _HdrStc.RRNSegSize)

        If RetStr <> "" Then Return (RetStr)

        ' Read file Header
        RetStr = ReadHdrStc()
        If RetStr <> "" Then Return RetStr
        RetStr = ReadHdrDyn()
        If RetStr <> "" Then Return RetStr
        Return RetStr
    End Function


    ''' <summary>
    ''' Deactivates the buffer slot of index IndexNum that holds inRBA. At most one active slot per
    ''' RBA is expected; a second match throws, after the first has already been deactivated.
    ''' </summary>
    Private Sub ReleaseBuff(ByVal inRBA As Long, ByVal IndexNum As Integer)
        'Resets a single node that was placed in the buffer.
        Dim SeqNo As Integer
        Dim RelCount As Integer
        For SeqNo = LBound(_NodeBuff, 2) To UBound(_NodeBuff, 2)
            If _NodeBuff(IndexNum, SeqNo).Active AndAlso _NodeBuff(IndexNum, SeqNo).KeyRBA = inRBA Then
                If RelCount > 0 Then
                    Throw New Exception("More than 1 buff to same RBA.")
                End If
                _NodeBuff(IndexNum, SeqNo).Active = False
                RelCount += 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives each index a row of 31 slots, numbered 0 to 30, all inactive. With no index
    ''' descriptors the buffer becomes Nothing.
    ''' </summary>
    Private Sub ResetBuff()
        If IndexDesc Is Nothing Then
            _NodeBuff = Nothing
            Exit Sub
        End If
        ReDim _NodeBuff(UBound(IndexDesc), 30)
        Dim ia As Integer
        Dim sa As Integer
        For ia = LBound(_NodeBuff, 1) To UBound(_NodeBuff, 1)
            For sa = LBound(_NodeBuff, 2) To UBound(_NodeBuff, 2)
                _NodeBuff(ia, sa) = New NodeBuffRec
                _NodeBuff(ia, sa).Active = False
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends one string, growing the array by exactly one element each call. For example, a
    ''' 2-element array is redimensioned to upper bound 2 and the value lands at index 2.
    ''' </summary>
    Private Sub AddRtnStr(ByVal inVal As String)
        If _rtnStr Is Nothing Then
            ReDim _rtnStr(0)
        Else
            ' ReDim Preserve copies the existing elements into the larger array.
            ReDim Preserve _rtnStr(_rtnStr.Length)
        End If
        _rtnStr(UBound(_rtnStr)) = inVal
    End Sub

    ''' <summary>
    ''' Clears every flag, sets ErrNum to OK and RRN to -1. Because OK defaults to False, each
    ''' caller must set OK itself on success.
    ''' </summary>
    Protected Sub InitStatus(Optional ByVal OKStat As Boolean = False)
        _status.OK = OKStat
        _status.DupKey = False
        _status.EOF = False
        _status.MiscErr = False
        _status.NoRecRead = False
        _status.NotFound = False
        _status.PosLost = False
        _status.PosNotSet = False
        _status.ResourceLocked = False
        _status.ErrNum = ISAMErrNum.OK
        _status.ErrStr = ""
        _status.RRN = -1
        _status.DupKeyIdx = Nothing
    End Sub

    ''' <summary>
    ''' These four builders share one message form and differ only in the leading noun.
    ''' </summary>
    Private Function EdStdErrMeth(ByVal Meth As String) As String
        Return "Method " & Meth & " is not supported in the " & GetEditionName(ISAMEdition) & " IXTADOR edition."
    End Function

    Private Function EdStdErrParm(ByVal Parm As String) As String
        Return "Parameter " & Parm & " is not supported in the " & GetEditionName(ISAMEdition) & " IXTADOR edition."
    End Function

    Private Function EdStdErrFeat(ByVal Feat As String) As String
        Return "Feature " & Feat & " is not supported in the " & GetEditionName(ISAMEdition) & " IXTADOR edition."
    End Function

    Private Function EdStdErrType(ByVal dType As String) As String
        Return "Data Type " & dType & " is not supported in the " & GetEditionName(ISAMEdition) & " IXTADOR edition."
    End Function

    ''' <summary>
    ''' Editions other than Pro and Std give "", which leaves a double space in the messages above.
    ''' </summary>
    Private Function GetEditionName(ByVal Edn As QUAVABEXEdition) As String
        Select Case Edn
            Case QUAVABEXEdition.Pro
                Return "Professional"
            Case QUAVABEXEdition.Std
                Return "Standard"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns True only when the password decrypts, has a plausible issue date and passes the
    ''' check chosen by its first byte. Any exception is turned into False, including bad Base64,
    ''' bad padding or a registry failure.
    ''' </summary>
    Private Function ChkPW(ByVal Password As String) As Boolean
        Try
            ' A blank or whitespace-only password falls back to the temporary one kept in the
            ' registry, which PWChkReg creates if absent.
            If Trim(Password) = "" Then Password = PWChkReg()
            Dim pwb() As Byte = DESDecrypt(Password, _prk)
            ' Three bytes is the minimum that holds the type byte plus the two-byte issue date.
            If pwb.Length < 3 Then Return False
            Dim isuDate As Date = PWGetDate(pwb, 1)
            ' Issue dates in the future, or earlier than the fixed lower bound, are rejected.
            If isuDate > Date.Today Or isuDate < #1/1/2010# Then Return False
            Select Case pwb(0)
                Case 41 '"T"
                    Return PWChkTemp(pwb)
                Case 51 '"P"
                    Return PWChkPerm(pwb)
                Case 61 '"C"
                    Return PWChkCorp(pwb)
                Case 71 '"D"
                    Return PWChkDev(pwb)
                Case 81 '"I"
                    Return PWChkInt(pwb)
                Case Else
                    Return False
            End Select
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reverses PWSetDate: two bytes at inOff hold the year part times 1000 plus the day of the
    ''' year.
    ''' </summary>
    Private Function PWGetDate(ByVal inBuff() As Byte, ByVal inOff As Integer) As Date
        Dim isuDate As UInt32 = BitConverter.ToUInt16(inBuff, inOff)
        ' For example, a stored 12100 gives 12.1, which CInt turns into year part 12.
        Dim isuYear As Integer = CInt(isuDate / 1000)
        ' Year parts above 70 map to the 1900s and the rest to the 2000s, so 12 becomes 2012.
        If isuYear > 70 Then
            isuYear += 1900
        Else
            isuYear += 2000
        End If
        Dim isuDay As Integer = isuDate Mod 1000
        Dim dt As New Date(isuYear, 1, 1)
        ' Day 1 is the first of January, hence the minus one; day 100 of 2012 is the year start
        ' plus 99 days.
        Return dt.AddDays(isuDay - 1)
    End Function

    ''' <summary>
    ''' Needs 5 bytes: the type byte, the issue date at 1 and the expiry date at 3. A password
    ''' expiring today still passes.
    ''' </summary>
    Private Function PWChkTemp(ByVal PwBuff() As Byte) As Boolean
        If PwBuff.Length < 5 Then Return False
        Dim expDate As Date = PWGetDate(PwBuff, 3)
        If expDate < Date.Today Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Needs 9 bytes: the type byte, the issue date at 1, a two-byte version at 3 and a four-byte
    ''' count at 5 that must be at least 1.
    ''' </summary>
    Private Function PWChkPerm(ByVal PwBuff() As Byte) As Boolean
        If PwBuff.Length < 9 Then Return False
        Dim Ver As UInt16 = BitConverter.ToInt16(PwBuff, 3)
        If Ver <> 101 Then Return False 'pw version must be 101
        Dim NumUsers As Integer = BitConverter.ToInt32(PwBuff, 5)
        If NumUsers < 1 Then Return False
        Return True
    End Function
    Private Function PWChkCorp(ByVal PwBuff() As Byte) As Boolean
        If PwBuff.Length < 9 Then Return False
        Dim Ver As UInt16 = BitConverter.ToInt16(PwBuff, 3)
        If Ver <> 101 Then Return False 'pw version must be 101
        Dim NumUsers As Integer = BitConverter.ToInt32(PwBuff, 5)
        If NumUsers < 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Same layout and rules as PWChkPerm, with the count at offset 5 read as a number of devices.
    ''' </summary>
    Private Function PWChkDev(ByVal PwBuff() As Byte) As Boolean
        If PwBuff.Length < 9 Then Return False
        Dim Ver As UInt16 = BitConverter.ToInt16(PwBuff, 3)
        If Ver <> 101 Then Return False 'pw version must be 101
        Dim NumDevs As Integer = BitConverter.ToInt32(PwBuff, 5)
        If NumDevs < 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Needs only 5 bytes; the two-byte value at offset 3 must be at least 1.
    ''' </summary>
    Private Function PWChkInt(ByVal PwBuff() As Byte) As Boolean
        If PwBuff.Length < 5 Then Return False
        Dim Ver As Integer = BitConverter.ToInt16(PwBuff, 3)
        If Ver < 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Returns the stored temporary password. When the key or value is missing, it creates one
    ''' valid for 30 days from today and saves it for later calls.
    ''' </summary>
    Private Function PWChkReg() As String
        Dim PerKy As String = "TempPW"
        Dim RetVal As Integer
        Dim RtnVal As String
        Try
            RetVal = QUAVABEXReadRegistry(RtnVal, PerKy)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' A missing key gives -1; a missing value comes back as Nothing, which Trim turns into "".
        If RetVal = -1 OrElse Trim(RtnVal) = "" Then ' value was not in the registry so create a temporary password
            Try
                RtnVal = PWCCTemp(Date.Today, Date.Today.AddDays(30), _prk)
                QUAVABEXWriteRegistry(PerKy, RtnVal)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End If
        Return RtnVal
    End Function

    ''' <summary>
    ''' Builds the 5-byte layout that PWChkTemp reads (type byte, issue date, expiry date) and
    ''' returns it encrypted as Base64.
    ''' </summary>
    Private Function PWCCTemp(ByVal IsuDate As Date, ByVal ExpDate As Date, ByVal strKey As String) As String
        Dim outBuff(4) As Byte
        outBuff(0) = 41
        PWSetDate(outBuff, 1, IsuDate)
        PWSetDate(outBuff, 3, ExpDate)
        Return DESEncrypt(outBuff, strKey)
    End Function

    ''' <summary>
    ''' Packs a date as the two-digit year times 1000 plus the day of the year. For example, day 100
    ''' of 2012 becomes 12100, which fits the UInt16.
    ''' </summary>
    Private Sub PWSetDate(ByRef inBuff() As Byte, ByVal inOff As Integer, ByVal inV As Date)
        Dim isuDate As UInt16 = CType(CInt(inV.Year Mod 100) * 1000 + CInt(inV.DayOfYear), UInt16)
        Dim dB() As Byte = BitConverter.GetBytes(isuDate)
        Array.Copy(dB, 0, inBuff, inOff, 2)
    End Sub

    ''' <summary>
    ''' Writes all four bytes of the Integer at inOff; the UInt16 overload below writes two.
    ''' </summary>
    Private Sub PWSetInt(ByRef inBuff() As Byte, ByVal inOff As Integer, ByVal inV As Integer)
        Dim dB() As Byte = BitConverter.GetBytes(inV)
        Array.Copy(dB, 0, inBuff, inOff, 4)
    End Sub

    Private Sub PWSetInt(ByRef inBuff() As Byte, ByVal inOff As Integer, ByVal inV As UInt16)
        Dim dB() As Byte = BitConverter.GetBytes(inV)
        Array.Copy(dB, 0, inBuff, inOff, 2)
    End Sub

    ''' <summary>
    ''' The TripleDES key is the 16-byte MD5 hash of the ASCII key string. The mode is ECB with the
    ''' provider's default padding, so a 5-byte buffer encrypts to 8 bytes before Base64.
    ''' </summary>
    Private Function DESEncrypt(ByVal inBuff() As Byte, ByVal strKey As String) As String

        'Get a key from the key string
        Dim Des As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim Key() As Byte = MD5.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(strKey))

        MD5 = Nothing
        'Set the encryption Key
        Des.Key = Key
        Des.Mode = Security.Cryptography.CipherMode.ECB

        'Create the crypto objects
        Dim Encryptor = Des.CreateEncryptor()

        Dim DataAsBytes() As Byte = inBuff

        Dim outBuffer() As Byte = Encryptor.TransformFinalBlock(DataAsBytes, 0, DataAsBytes.Length)

        Dim rtnVal As String = System.Convert.ToBase64String(outBuffer)
        Return rtnVal

    End Function

    ''' <summary>
    ''' Mirror of DESEncrypt with the same key derivation and mode. Bad Base64 or padding throws,
    ''' which ChkPW turns into False.
    ''' </summary>
    Private Function DESDecrypt(ByVal strEncrypted As String, ByVal strKey As String) As Byte()

        'Get a key from the key string

        Dim Des As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim Key() As Byte = MD5.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(strKey))
        MD5 = Nothing

        'Set the encryption Key
        Des.Key = Key
        Des.Mode = Security.Cryptography.CipherMode.ECB
        Dim OBuff() As Byte
        Dim IBuff() As Byte

        'Create the crypto objects
        Dim Decryptor = Des.CreateDecryptor()

        IBuff = Convert.FromBase64String(strEncrypted)
        OBuff = Decryptor.TransformFinalBlock(IBuff, 0, IBuff.Length)

        Dim unEncryptedString As String = System.Text.ASCIIEncoding.ASCII.GetString(OBuff)
        Des = Nothing
        Return OBuff
    End Function


    ''' <summary>
    ''' Writes a value under HKEY_CURRENT_USER at the product key path, with SubKeyName appended
    ''' after a backslash when given.
    ''' </summary>
    Private Sub QUAVABEXWriteRegistry(ByVal ValueName As String, ByVal Value As Object, Optional ByVal SubKeyName As String = "")

        Dim appKey As String = ProdRegKey 'Application Key
        Dim Skey As Microsoft.Win32.RegistryKey
        Dim RegVersion As Microsoft.Win32.RegistryKey
        Dim RoorReg As Microsoft.Win32.RegistryKey

        RoorReg = Microsoft.Win32.Registry.CurrentUser

        Try
            'Open application key with the rights to write 
            If SubKeyName <> "" Then
                appKey = appKey & "\" & SubKeyName
            End If
            Skey = RoorReg.OpenSubKey(appKey, True)
            ' CreateSubKey also creates any missing parent keys and returns a writable key.
            If Skey Is Nothing Then 'if the key does not exist, create it
                Skey = RoorReg.CreateSubKey(appKey)
            End If
            Skey.SetValue(ValueName, Value)
        Catch ex As Exception
            Throw New Exception("Error occured in Write Registry:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns -1 when the key does not exist, otherwise 0. A missing value inside an existing key
    ''' still returns 0, with RtnVal set to Nothing.
    ''' </summary>
    Private Function QUAVABEXReadRegistry(ByRef RtnVal As Object, ByVal ValueName As String, _
    Optional ByVal SubKeyName As String = "") As Integer
        Dim RegVersion As Microsoft.Win32.RegistryKey
        Dim appKey As String = ProdRegKey 'Application Key

        Dim RoorReg As Microsoft.Win32.RegistryKey


        RoorReg = Microsoft.Win32.Registry.CurrentUser
        If SubKeyName <> "" Then
            appKey = appKey & "\" & SubKeyName
        End If
        'Checking whether the Key is opened.
        RegVersion = RoorReg.OpenSubKey(appKey, False)
        If RegVersion Is Nothing Then
            Return -1
        End If
        Try
            RtnVal = RegVersion.GetValue(ValueName)
        Catch ex As Exception
            Throw New Exception("Error occured in Read Registry:" & ex.Message)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Reads the static header in the fixed field order in which it is stored, so any change to
    ''' that order must match the writer.
    ''' </summary>
    Private Function ReadHdrStc() As String
        Dim BytesRead As Integer
        Dim ctemp(31) As Byte
        Dim b() As Byte
        Dim Offset As Integer

        Try
            ' Anything shorter than 8 bytes cannot hold a header and is rejected before any seek.
            If _fs.Length < 8 Then Return "File is too short."
            'Read the HdrStc Length
            _fs.Seek(_HdrStcOff, SeekOrigin.Begin)
            ' The first four bytes give the static header length. The dynamic header starts right
            ' after it, which sets _HdrDynOffset.
            Dim LenBuff(3) As Byte
            BytesRead = _fs.Read(LenBuff, 0, LenBuff.Length)
            If BytesRead <> LenBuff.Length Then Return "File is too short."
            Try
                GetVal(LenBuff, Offset, _HdrStc.HdrStcLen)
            Catch ex As Exception
                Return "HeaderLen error:" & ex.Message
            End Try
            _HdrDynOffset = _HdrStcOff + _HdrStc.HdrStcLen
            ReDim b(_HdrStc.HdrStcLen - 1)

            ' The whole header is read again from its start, length field included, so fields can
            ' be parsed from one buffer.
            _fs.Seek(_HdrStcOff, SeekOrigin.Begin)
            BytesRead = _fs.Read(b, 0, b.Length)
            If BytesRead <> b.Length Then Return "File is too short."
            ' Offset 4 skips the length field already read.
            Offset = 4
            GetVal(b, Offset, _HdrStc.Encr)

            ' The IV and key each take a fixed 32 bytes. They pass through XlateBytes, and RTrim
            ' then drops trailing space padding.
            Array.Copy(b, Offset, ctemp, 0, 32)
            XlateBytes(ctemp, 0, 32)
            _HdrStc.AESIV = RTrim(System.Text.Encoding.ASCII.GetString(ctemp))
            Offset += 32

            Array.Copy(b, Offset, ctemp, 0, 32)
            XlateBytes(ctemp, 0, 32)
            _HdrStc.AESKey = RTrim(System.Text.Encoding.ASCII.GetString(ctemp))
            Offset += 32

            ' The column and index descriptor parsers continue from the current Offset, so their
            ' order here must not change.
            BuffToDataColDesc(b, Offset)

            BuffToIndexDesc(b, Offset)
            ' Each index has one stored data length. Its full node length is then derived by
            ' CalcNodeLen, so NodeDataLen must be filled before CalcNodeLen runs.
            If IndexDesc Is Nothing Then
                _HdrStc.NodeLen = Nothing
                _HdrStc.NodeDataLen = Nothing
            Else
                ReDim _HdrStc.NodeLen(UBound(IndexDesc))
                ReDim _HdrStc.NodeDataLen(UBound(IndexDesc))
                For c As Integer = 0 To UBound(IndexDesc)
                    Try
                        GetVal(b, Offset, _HdrStc.NodeDataLen(c))
                    Catch ex As Exception
                        Return "NodeLen error:" & ex.Message
                    End Try
                    _HdrStc.NodeLen(c) = CalcNodeLen(c)
                Next
            End If

            Try
                GetVal(b, Offset, _HdrStc.DataDataLen)
            Catch ex As Exception
                Return "DataLen error:" & ex.Message
            End Try

            Try
                GetVal(b, Offset, _HdrStc.RRNSegSize)
            Catch ex As Exception
                Return "RRNSegSize error:" & ex.Message
            End Try

            Try
                GetVal(b, Offset, _HdrStc.TableName, 0)
            Catch ex As Exception
                Return "TableName error:" & ex.Message
            End Try

            GetVal(b, Offset, _HdrStc.MaxLenErr)

            GetVal(b, Offset, _HdrStc.AppRelease, 0)
            _HdrStc.AppRelease = Trim(_HdrStc.AppRelease)

            ' On success the function ends without a Return and yields Nothing. VB string
            ' comparison treats Nothing as equal to "", so callers such as ResetFile read this as
            ' success.
            SetStaticVars()
        Catch ex As Exception
            Return "Error reading Static Header:" & ex.Message
        End Try

    End Function



#End Region



End Class
