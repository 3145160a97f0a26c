Imports System.Threading

Partial Public Class ISAMFile

#Region " Locking Module Level Variable Declarations "

    ' Manages ISAMFile's own data lock in ReadWrite mode.

#End Region

#Region " Constants & Module level variable declarations "

    ' place an app limit on the number of std edition records.

    ' next few declarations are related to keeping track of the last key retrieved from the file.


#End Region

#Region "Maintenance methods..."

    Public Sub Add(ByVal DataValue As DataRow)

        Dim Msg As String
        Dim RBA As Int64
        Dim TmpInt As Integer
        Dim IndexNum As Integer
        Dim sbuff() As Byte

        InitStatus(False)
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
        ElseIf _fileAccess <> ISAMAccess.ReadWrite Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not opened for ReadWrite."
        Else
            Msg = CheckDataRow(DataValue) ' User defined datarow must container all data columns.

            If Msg <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = Msg
            Else
                Msg = CheckDataRowVals(DataValue)

                If Msg <> "" Then
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = Msg
                Else
                    ResetCur("N")

                    ' Unlock any data rec that is locked.
                    UnlockDataRec()

                    ' Any held data lock is released before the header is locked, so Add holds
                    ' only the header lock for the whole insert.
                    Msg = GetLockHdr()

                    If Msg <> "" Then
                        _status.ErrNum = ISAMErrNum.MiscErr
                        _status.MiscErr = True
                        _status.ErrStr = Msg
                    Else
                        If Me.ISAMEdition = QUAVABEXEdition.Std Then
                            ' The limit is checked under the header lock, so NumRecs is current.
                            ' Because the test is >=, a file already at _maxStdrecs records
                            ' refuses the add. With a limit of 100, the hundredth record is
                            ' accepted but not the hundred-and-first.
                            If _HdrDyn.NumRecs >= _maxStdrecs Then
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = EdStdErrFeat("Records > " & _maxStdrecs)
                                GoTo Done
                            End If
                        End If

                        Try

                            ' Duplicate keys are checked across all indexes before anything is
                            ' written. Nothing means no conflict. DupKeyIdx stays set for
                            ' BldDupKeyMsg.
                            _status.DupKeyIdx = CheckDupKeys(DataValue, Nothing)

                            If Not _status.DupKeyIdx Is Nothing Then
                                Msg = "Value will create a Duplicate key in index(s) " & BldDupKeyMsg() & "."
                                _status.ErrNum = ISAMErrNum.DupKey
                                _status.DupKey = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End If

                            ' The buffer is sized to the data area of one record. TmpInt returns
                            ' the serialized length, which is checked against the same limit
                            ' below.
                            ReDim sbuff(_HdrStc.DataDataLen - 1)
                            TmpInt = 0 ' serves as the length of the data value, also the index into colDesc

                            Try
                                SerDataValue(DataValue, sbuff, TmpInt)

                            Catch caught As Exception
                                Msg = "Error serializing data row:" & caught.Message
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End Try

                            ' Insure that data will fit within a data record.
                            If TmpInt > _HdrStc.DataDataLen Then
                                Msg = "Sum of lengths of data fields is greater than the maximum allowed."
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End If

                            RBA = AddDataRec(sbuff, TmpInt)
                            ' The count is raised as soon as the data record exists, before any
                            ' index node is added.
                            _HdrDyn.NumRecs = _HdrDyn.NumRecs + 1

                            ' _root and IndexDesc share the same bounds, one root per index, so
                            ' IndexNum also names the index in messages.
                            For IndexNum = 0 To ArrUBound(_root)
                                Msg = AddNode(DataValue, IndexNum, RBA)
                                If Msg <> "" Then
                                    _status.ErrNum = ISAMErrNum.MiscErr
                                    _status.MiscErr = True
                                    _status.ErrStr = "Error setting index " & IndexDesc(IndexNum).Name & ":" & Msg
                                    GoTo Done
                                End If
                            Next IndexNum

                            Msg = FlushToDisk()

                            If Msg <> "" Then
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End If

                            ' Last-key tracking is cleared after every successful insert.
                            _lastKey = Nothing
                            _lastKeyStat = "E"

                        Catch caught As Exception
                            ' Note that any error at this point would probably mean damage to file structure.
                            Msg = caught.Message
                            _status.ErrNum = ISAMErrNum.MiscErr
                            _status.MiscErr = True
                            _status.ErrStr = Msg
                            GoTo Done
                        End Try

                        _status.OK = True
                        ' This reports the RRN recorded when the data record was added.
                        _status.RRN = _createDataRRN

                    End If

Done:
                    ' Every exit taken after the header lock, including the edition limit and
                    ' errors, passes here to release it.
                    If _hdrLocked Then
                        UnlockHdr()
                    End If

                End If
            End If
        End If

    End Sub

    Public Sub Delete()

        Dim Msg As String
        Dim TmpStr As String
        Dim TmpInt As Integer
        Dim DataHdr As DataHdrRec
        Dim logNode As ISAMNode
        Dim ErrMsgs As String

        InitStatus(False)
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
        ElseIf _fileAccess <> ISAMAccess.ReadWrite Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not opened for ReadWrite."
        ElseIf _dataLockRBA < 1 Then
            ' A value below 1 means no record is currently locked. Delete acts only on the record
            ' last read with a lock.
            _status.ErrNum = ISAMErrNum.NoRecRead
            _status.NoRecRead = True
            _status.ErrStr = "You must Read/Lock a record prior to Delete."
        Else
            TmpStr = GetLockHdr()

            If TmpStr <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = TmpStr
            Else
                Try
                    ' The data header is read before the record is removed because it supplies
                    ' each index's NodeRBA and the RRN that is marked deleted below.
                    DataHdr = ReadDataHdr(_dataLockRBA)

                    ' Delete the node in each index associated with the row.
                    For TmpInt = 0 To ArrUBound(IndexDesc)

                        logNode = Nothing
                        Try
                            logNode = New ISAMNode(Me, TmpInt, DataHdr.NodeRBA(TmpInt), -1)

                        Catch caught As Exception
                            AddMsg(ErrMsgs, "Index " & IndexDesc(TmpInt).Name & ", Error creating node from data Rec:" & caught.Message, ",")
                        End Try

                        If Not logNode Is Nothing Then
                            ' Node constructor reads in node data from file but doesn't check for a bad node.
                            DeleteNode(logNode, TmpInt)

                        End If

                    Next TmpInt

                    DeleteDataRec(_dataLockRBA)
                    PutRRNSegRBA(DataHdr.RRN, -1) ' Data Rec is deleted now: write marker to that effect.

                    ' This guard keeps the count from going below zero.
                    If _HdrDyn.NumRecs > 0 Then
                        _HdrDyn.NumRecs = _HdrDyn.NumRecs - 1
                    End If

                    ' If deleted last record, then re-init the file.
                    If _HdrDyn.FData = -1 And _fileShare = ISAMShare.None Then
                        ' The file is re-initialised on removal of the last record only under
                        ' ISAMShare.None. With sharing, the change is just flushed.
                        TmpStr = ResetFile()

                    Else
                        TmpStr = FlushToDisk()
                    End If

                    If TmpStr <> "" Then
                        _status.ErrNum = ISAMErrNum.MiscErr
                        _status.MiscErr = True
                        _status.ErrStr = TmpStr
                        GoTo Done
                    End If

                    ' The data lock and the held row are released only after the change has
                    ' reached disk.
                    UnlockDataRec()
                    _holdRow = Nothing

                Catch caught As Exception
                    Msg = caught.Message
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = Msg
                    GoTo Done
                End Try

                _status.OK = True

            End If

Done:
            ' No more errors are possible so unlock the hdr if it's locked.
            If _hdrLocked Then
                UnlockHdr()
            End If

            ' Errors from building index nodes neither stop the delete nor clear OK. They are
            ' collected and appended to ErrStr, so OK can be True while ErrStr is not empty.
            If ErrMsgs <> "" Then
                AddMsg(_status.ErrStr, ErrMsgs, vbCrLf)
            End If

        End If

    End Sub

#End Region

#Region "Reading Methods, CurNext & CurPrev..."

    Public Sub GetKey(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        ' DataValue specs the columns to use for searching, and the search values for those columns.
        ' Any columns with null values will be ignored. If any non-null columns for a single index are specified, then values for all columns in that index must be specified.

        Dim ColIdx As Integer
        Dim keyBuff() As Byte
        Dim key As ISAMKey
        Dim logNode As ISAMNode
        Dim ltNode As ISAMNode
        Dim dataHdr As DataHdrRec
        Dim CurStatResult As Boolean
        Dim TmpStr As String
        Dim CurPos As String
        Dim tgtCompare As Integer
        Dim LocalDataValue As DataRow = _blankTable.NewRow

        InitStatus(False)
        ' All key reads use the index currently chosen for ordering.
        ColIdx = _OindexNum
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"

        ElseIf _OindexNum < 0 Then
            TmpStr = "File does not contain an Index."
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = TmpStr

        Else
            TmpStr = CheckDataRow(DataValue)
            If TmpStr <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = TmpStr
            Else
                ' Enforces the rule above: within the ordering index, the key columns are either
                ' all null or all given.
                TmpStr = CheckDataRowKeyNulls(DataValue, ColIdx)
                If TmpStr <> "" Then
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = TmpStr
                Else
                    ' Validate section of RecLock
                    TmpStr = SetRecLock(RecLock)
                    If TmpStr <> "" Then
                        _status.ErrNum = ISAMErrNum.MiscErr
                        _status.MiscErr = True
                        _status.ErrStr = TmpStr

                    Else
                        ' Unlock any locked data rec.
                        UnlockDataRec()
                        SetDataLockExpTime()

                        ' Each pass searches the index under the header lock, then drops that lock
                        ' before trying for the record lock. So the search is repeated on every
                        ' retry against the tree as it stands at that moment. The loop leaves
                        ' through Exit While with a node in hand, or through Done on an error, a
                        ' not-found or a timeout.
                        While True
                            logNode = Nothing

                            ' Need to lock the file header rec while doing reads.
                            TmpStr = GetLockHdr()
                            If TmpStr <> "" Then
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = TmpStr
                                GoTo Done
                            End If

                            Try
                                ' If there are no data recs, file is empty.
                                If _HdrDyn.FData = -1 Then
                                    _status.ErrNum = ISAMErrNum.NotFound
                                    _status.NotFound = True
                                    CurStatResult = True
                                    CurPos = "B"
                                    GoTo Done
                                End If

                                keyBuff = RowToKeyBuff(DataValue, ColIdx)
                                key = New ISAMKey(Me, ColIdx, keyBuff, 1)

                                ' If index doesn't allow dupKey's, then FindNode uses CompKey.
                                If Not IndexDesc(ColIdx).AllowDupKey Then

                                    logNode = FindNode(key, _root(ColIdx))

                                    ' From here on out, failure to find node => return no node.
                                    If logNode Is Nothing Then
                                        _status.ErrNum = ISAMErrNum.NotFound
                                        _status.NotFound = True
                                        _status.ErrStr = "Record not found."
                                        CurStatResult = True
                                        CurPos = "N"
                                        GoTo Done
                                    End If
                                    ' Else node was found
                                Else
                                    ' When AllowDupKey is true, have to find the node just below the key, then the node after it.
                                    ' (FindNodeLT & FindNodeGT only seek on Keys, not RBAs).
                                    ' This will return the first occurrence of the key or the first node above that.
                                    ltNode = Nothing
                                    ' FindNodeLT and FindNodeGT compare keys only. With duplicates
                                    ' allowed, the first entry equal to the key is reached as the
                                    ' successor of the last node strictly below it. That successor
                                    ' may still hold a larger key, hence the equality test further
                                    ' down.
                                    FindNodeLT(key, _root(ColIdx), ltNode)
                                    If ltNode Is Nothing Then
                                        ' No node is below the key. Start at the first node.
                                        logNode = _root(ColIdx)
                                        ' Nothing lies below the key, so the candidate is the
                                        ' leftmost node of this index, found by following Left
                                        ' until the sentinel.
                                        While Not logNode.Left.Sentinial
                                            logNode = logNode.Left
                                        End While
                                    Else
                                        logNode = Nothing
                                        FindNodeGT(ltNode.KeyValue, Me(ColIdx), logNode)
                                        If logNode Is Nothing Then
                                            _status.ErrNum = ISAMErrNum.NotFound
                                            _status.NotFound = True
                                            _status.ErrStr = "Record not found."
                                            CurStatResult = True
                                            CurPos = "N"
                                            GoTo Done
                                        End If
                                    End If

                                    ' Now check that the node key = supplied key.

                                    tgtCompare = CompKey(keyBuff, logNode.KeyValue._keyBuff, _
                                               -1, -1, ColIdx, Me.IndexDesc, Me.DataColDesc)
                                    ' Only an exact key match counts. A nonzero compare means the
                                    ' search landed on the next greater key.
                                    If tgtCompare <> 0 Then
                                        _status.ErrNum = ISAMErrNum.NotFound
                                        _status.NotFound = True
                                        _status.ErrStr = "Record not found."
                                        CurStatResult = True
                                        CurPos = "N"
                                        GoTo Done
                                    End If

                                End If

                            Catch caught As Exception
                                TmpStr = caught.Message
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = TmpStr
                                GoTo Done
                            End Try

                            ' On to getting data.
                            ' If no record lock is wanted, go straight to reading the data.
                            If RecLock = ISAMRecLock.No Then
                                ' With no record lock wanted, the loop exits still holding the
                                ' header lock. The read below relies on that, and the _hdrLocked
                                ' test then skips relocking.
                                Exit While
                            End If

                            ' At this point, the hdr may be locked. Don't do update until after we have data lock.
                            UnlockHdr()

                            Try

                                If LockDataRec(logNode.DataRBA) Then
                                    Exit While
                                End If
                            Catch caught As Exception
                                TmpStr = "Data lock error: " & caught.Message
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = TmpStr
                                GoTo Done
                            End Try

                            ' _DataLockExpTime is set once before the loop, so it bounds the whole
                            ' retry sequence, not each try. Between tries the thread sleeps
                            ' _LockWaitInt milliseconds. With an interval of 200 and a limit two
                            ' seconds out, that is about ten attempts.
                            If DateTime.Compare(System.DateTime.Now, _DataLockExpTime) > 0 Then
                                logNode = Nothing
                                _status.ErrNum = ISAMErrNum.ResourceLocked
                                _status.ResourceLocked = True
                                _status.ErrStr = TmpStr
                                GoTo Done
                            End If

                            ' Wait a while before trying again.
                            Thread.Sleep(_LockWaitInt)
                        End While

                        ' Get the data record & header.
                        ' If a rec was found &  was locked, then we must have gotten the lock by now.)
                        If Not _hdrLocked Then
                            TmpStr = GetLockHdr()
                            If TmpStr <> "" Then
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = TmpStr
                                GoTo Done
                            End If

                        End If

                        Try
                            dataHdr = ReadDataHdr(logNode.DataRBA)

                            ' A more efficient way to do this would be to put a ReadDataVals
                            ' function in the panel class. However, for the sake of status
                            ' updates, etc, it makes sense to do this once first. Then all other
                            ' reads by indexed column can read data values straight off disk.
                            GetDataValue(logNode.DataRBA, DataValue)
                            ' The row read here is kept for ReWrite, which passes it to
                            ' CheckDupKeys.
                            SetHoldRow(DataValue)

                        Catch caught As Exception
                            UnlockDataRec()
                            TmpStr = "Error retrieving data record:" & caught.Message
                            _status.ErrNum = ISAMErrNum.MiscErr
                            _status.MiscErr = True
                            _status.ErrStr = TmpStr
                            GoTo Done
                        End Try

                        _status.RRN = dataHdr.RRN
                        _status.OK = True
                        CurStatResult = True
                        CurPos = ""

Done:
                        UnlockHdr()

                        ' Last-key tracking is updated on success and on not-found, never after an
                        ' error. On not-found logNode is Nothing, and CurPos is "B" for an empty
                        ' file or "N" otherwise.
                        If CurStatResult Then
                            SetLastKey(logNode, CurPos, _status.RRN)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Public Sub GetNextKey(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        GetNPKey(DataValue, "N", _OindexNum, RecLock)

    End Sub

    Public Sub GetPrevKey(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        GetNPKey(DataValue, "P", _OindexNum, RecLock)

    End Sub

    Public Sub GetFirstKey(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        GetNPKey(DataValue, "F", _OindexNum, RecLock)

    End Sub

    Public Sub GetLastKey(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        GetNPKey(DataValue, "L", _OindexNum, RecLock)

    End Sub

    Public Sub GetNextSeq(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        ' The Std edition refuses the stored-order and RRN reads before any file state is
        ' touched.
        If Me.ISAMEdition = QUAVABEXEdition.Std Then
            InitStatus(False)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("GetNextSeq")
            Exit Sub
        End If

        GetNPSeq(DataValue, "N", _OindexNum, RecLock)

    End Sub

    Public Sub GetPrevSeq(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        If Me.ISAMEdition = QUAVABEXEdition.Std Then
            InitStatus(False)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("GetPrevSeq")
            Exit Sub
        End If

        GetNPSeq(DataValue, "P", _OindexNum, RecLock)

    End Sub

    Public Sub GetFirstSeq(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        If Me.ISAMEdition = QUAVABEXEdition.Std Then
            InitStatus(False)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("GetFirstSeq")
            Exit Sub
        End If

        GetFLRSeq(DataValue, "F", _OindexNum, RecLock, -1)

    End Sub

    Public Sub GetLastSeq(ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        If Me.ISAMEdition = QUAVABEXEdition.Std Then
            InitStatus(False)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("GetLastSeq")
            Exit Sub
        End If

        GetFLRSeq(DataValue, "L", _OindexNum, RecLock, -1)

    End Sub

    Public Sub GetRRN(ByVal RRN As Int64, ByRef DataValue As DataRow, Optional ByVal RecLock As ISAMRecLock = ISAMRecLock.Open)

        If Me.ISAMEdition = QUAVABEXEdition.Std Then
            InitStatus(False)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("GetRRN")
            Exit Sub
        End If

        ' Only GetRRN passes a real RRN to GetFLRSeq; the First and Last calls pass -1.
        GetFLRSeq(DataValue, "R", _OindexNum, RecLock, RRN)

    End Sub

#End Region

    Public Sub Release()

        Dim sRRN As Int64
        Dim Msg As String

        ' InitStatus clears the status, so the RRN of the last read is saved first and reported
        ' again on success.
        sRRN = _status.RRN

        InitStatus(False)
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
        ElseIf _fileAccess <> ISAMAccess.ReadWrite Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not opened for ReadWrite."
        ElseIf _dataLockRBA < 1 Then
            _status.ErrNum = ISAMErrNum.NoRecRead
            _status.NoRecRead = True
            _status.ErrStr = "You must Read/Lock a record prior to Release."
        Else
            Msg = GetLockHdr()

            If Msg <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = Msg
            Else
                Try
                    UnlockDataRec()

                Catch caught As Exception
                    Msg = caught.Message
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = Msg
                    GoTo Done
                End Try

                _status.RRN = sRRN
                _status.OK = True
            End If

Done:
            ' No more errors are possible so unlock the hdr if it's locked.
            If _hdrLocked Then
                UnlockHdr()
            End If

        End If

    End Sub

    Public Sub ReWrite(ByVal DataValue As DataRow)

        Dim sRRN As Int64
        Dim TmpInt As Integer
        Dim Msg As String

        ' InitStatus clears the status, so the RRN of the locked record is saved first and
        ' reported again on success.
        sRRN = _status.RRN

        InitStatus(False)
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
        ElseIf _fileAccess <> ISAMAccess.ReadWrite Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not opened for ReadWrite."
        Else
            Msg = CheckDataRow(DataValue)

            If Msg <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = Msg
            Else
                Msg = CheckDataRowVals(DataValue)

                If Msg <> "" Then
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = Msg
                ElseIf _dataLockRBA < 1 Then
                    ' ReWrite acts only on a record currently held by a data lock; below 1 means
                    ' none is.
                    _status.ErrNum = ISAMErrNum.NoRecRead
                    _status.NoRecRead = True
                    _status.ErrStr = "You must Read/Lock a record prior to ReWrite."
                Else
                    Msg = GetLockHdr()

                    If Msg <> "" Then
                        _status.ErrNum = ISAMErrNum.MiscErr
                        _status.MiscErr = True
                        _status.ErrStr = Msg
                    Else
                        Try

                            ' Unlike Add, the row held from the locking read is passed along with
                            ' the new values.
                            _status.DupKeyIdx = CheckDupKeys(DataValue, _holdRow)

                            If Not _status.DupKeyIdx Is Nothing Then
                                Msg = "Value will create a Duplicate key in index(s) " & BldDupKeyMsg() & "."
                                _status.ErrNum = ISAMErrNum.DupKey
                                _status.DupKey = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End If

                            ' The data record is rewritten before the index nodes are changed. The
                            ' file is flushed only after every index has been updated.
                            Msg = PutDataValue(DataValue, _dataLockRBA)

                            If Msg <> "" Then
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End If

                            ' Update the node of each index for the rewritten row.
                            For TmpInt = 0 To ArrUBound(IndexDesc)
                                ChangeNodeKey(DataValue, TmpInt, _dataLockRBA)
                            Next TmpInt

                            Msg = FlushToDisk()

                            If Msg <> "" Then
                                _status.ErrNum = ISAMErrNum.MiscErr
                                _status.MiscErr = True
                                _status.ErrStr = Msg
                                GoTo Done
                            End If

                            ' Just in case data locked after hold rec set.
                            UnlockDataRec()
                            _holdRow = Nothing

                        Catch caught As Exception
                            Msg = caught.Message
                            _status.ErrNum = ISAMErrNum.MiscErr
                            _status.MiscErr = True
                            _status.ErrStr = Msg
                            GoTo Done
                        End Try

                        _status.RRN = sRRN
                        _status.OK = True

Done:
                        If _hdrLocked Then
                            UnlockHdr()
                        End If

                    End If

                End If
            End If
        End If

    End Sub

#Region "Pos Methods..."

    Public Sub SetFilePos(Optional ByVal BeginEnd As ISAMBE = ISAMBE.BOF)
        ' Note that DataValue is not used for begin/end pos.
        ' FileCur is set to BOFS or EOFS state. CurNextKey or CurPrevKey will
        ' translate cursor state into a send BOFS/first rec or last rec/EOFS
        ' depending on their initialization.

        InitStatus(False)
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
        ElseIf Me.ISAMEdition = QUAVABEXEdition.Std Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("SetFilePos")
        ElseIf BeginEnd = ISAMBE.BOF Then
            ResetCur("B")
            _status.OK = True
        Else
            ResetCur("E")
            _status.OK = True
        End If

    End Sub

    Public Sub SetFilePos(ByVal Relation As ISAMPosRel, ByVal DataValue As DataRow)
        ' Reuse part of the read code to find the node associated with a DataValue, but
        ' doesn't do any actual read of the data.
        ' Purposes would be to speed access by finding initial pos based on [starting] key values.

        Dim ColIdx As Integer
        Dim keyBuff() As Byte
        Dim key As ISAMKey
        Dim logNode As ISAMNode
        Dim TmpStr As String

        ColIdx = _OindexNum
        InitStatus(False)
        ' In this overload the edition check comes before the open check.
        If Me.ISAMEdition = QUAVABEXEdition.Std Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("SetFilePos")
            Exit Sub
        End If

        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
        ElseIf _OindexNum < 0 Then
            TmpStr = "File does not contain an Index."
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = TmpStr

        Else
            ' If DataValue is nothing, then it's a seek to bof.
            ResetCur("B")
            ' The cursor was reset to the beginning before any search, so a seek that fails or
            ' finds nothing leaves it at BOF. A Nothing row is simply a seek to BOF.
            If DataValue Is Nothing Then
                _status.OK = True

            Else
                ' If file is empty, nothing to seek.
                If _HdrDyn.FData = -1 Then
                    ' For an empty file the cursor stays at BOF and the header is never locked.
                    _status.OK = True

                Else
                    ' Need to lock the file header rec while doing reads.
                    TmpStr = GetLockHdr()
                    If TmpStr <> "" Then
                        _status.ErrNum = ISAMErrNum.MiscErr
                        _status.MiscErr = True
                        _status.ErrStr = TmpStr

                    Else
                        Try
                            keyBuff = RowToKeyBuff(DataValue, ColIdx)
                            ' The key is built with _maxLineNum as its last argument, where GetKey
                            ' uses 1.
                            key = New ISAMKey(Me, ColIdx, keyBuff, _maxLineNum)

                            ' A Relation other than LT or GT matches no case. The call still
                            ' reports OK, with the cursor at BOF.
                            Select Case Relation
                                Case ISAMPosRel.LT
                                    logNode = Nothing
                                    FindNodeLT(key, _root(ColIdx), logNode)
                                    SetLastKey(logNode, "B", -1)

                                Case ISAMPosRel.GT
                                    logNode = Nothing
                                    FindNodeGT(key, _root(ColIdx), logNode)
                                    SetLastKey(logNode, "E", -1)
                            End Select

                        Catch caught As Exception
                            TmpStr = caught.Message
                            _status.ErrNum = ISAMErrNum.MiscErr
                            _status.MiscErr = True
                            _status.ErrStr = TmpStr
                            GoTo Done
                        End Try

                        _status.OK = True
                    End If

Done:
                    ' The header is unlocked here on the error path as well.
                    UnlockHdr() ' Everything happens in memory now. So unlock the header.
                End If

            End If

        End If

    End Sub

#End Region
End Class
