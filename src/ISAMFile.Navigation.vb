' Moves through an ISAM file's records, either in key order through an index tree or in the
' physical order of the data records, and keeps the data chain and lock deadline needed for that.
' Data records form a doubly linked list on disk, with _HdrDyn.FData and _HdrDyn.LData as the ends
' and -1 marking a missing neighbour. Indexes are ordered binary trees of ISAMNode whose leaves
' are sentinel nodes. GetNPKey and GetNPSeq follow the same sequence: reset status, validate,
' normalise the lock mode, drop any held data lock, set a lock deadline, then loop taking the
' header lock and locating the target until it is found or a record lock is won. Both share
' _status, _lastRRN, _hdrLocked and the header lock, and release the header at a common exit
' label.
Option Explicit On
Imports System.Threading

Partial Public Class ISAMFile
#Region " Private Properties "
    'Index Param
    'File Param

    'Index Param
#End Region
#Region " Public.sh Parameters "

#End Region
#Region " Private Methods "

#Region "Properties"
    ''' <summary>
    ''' Checks only the columns that make up index IndexNum, using each column's description. A
    ''' DBNull value is rejected unless AllowDBNull is set, and a String or byte array value is
    ''' rejected when its length exceeds MaxLength. Values of other types pass unchecked. The first
    ''' failure is returned as a message, for example a 12-character string against MaxLength 10
    ''' gives "DataValue Column Name (3), Value's length (12) is larger than the maximum allowed
    ''' (10)."
    ''' </summary>
    Private Function CheckDataRowKeyNulls(ByVal inRow As DataRow, ByVal IndexNum As Integer) As String
        Dim colNum As Integer
        Dim errMsg As String
        ' UBound is inclusive, so every entry of IndexFld, including the last, is checked.
        For i As Integer = 0 To UBound(IndexDesc(IndexNum).IndexFld)
            colNum = IndexDesc(IndexNum).IndexFld(i).ColNum
            ' The prefix is built before the type test so that any message names both the column
            ' and its number.
            errMsg = "DataValue Column " & _
                        inRow.Table.Columns(colNum).ColumnName & _
                        " (" & colNum & "), "
            ' Dispatches on the runtime type name of the stored value, compared with the tn name
            ' constants.
            Select Case inRow(colNum).GetType.Name
                Case tnDBNull
                    If DataColDesc(colNum).AllowDBNull = False Then
                        Return errMsg & "Value cannot be DBNull."
                    End If
                Case tnString
                    If inRow(colNum).ToString.Length > DataColDesc(colNum).MaxLength Then
                        Return errMsg & "Value's length (" & inRow(colNum).ToString.Length & _
                            ") is larger than the maximum allowed (" & DataColDesc(colNum).MaxLength & ")."
                    End If
                Case tnByteArray
                    ' The value is typed Object, so Length is resolved by late binding on the byte
                    ' array.
                    If inRow(colNum).Length > DataColDesc(colNum).MaxLength Then
                        Return errMsg & "Value's length (" & inRow(colNum).Length & _
                            ") is larger than the maximum allowed (" & DataColDesc(colNum).MaxLength & ")."
                    End If
            End Select
        Next
        ' An empty string tells the caller that every key column passed.
        Return ""
    End Function

    ''' <summary>
    ''' Translates a type name into its Type constant, accepting paired spellings such as tnInteger
    ''' or tnInt32 for the same type. Unrecognised names return Nothing, so callers must test the
    ''' result before using it.
    ''' </summary>
    Private Function NameToDataType(ByVal TypeName As String) As Type
        Select Case TypeName
            Case tnInteger, tnInt32
                Return tpInt32
            Case tnInt16, tnShort
                Return tpInt16
            Case tnInt64, tnLong
                Return tpInt64
            Case tnString
                Return tpString
            Case tnDecimal
                Return tpDecimal
            Case tnDateTime
                Return tpDateTime
            Case tnBoolean
                Return tpBoolean
            Case tnByte
                Return tpByte
            Case tnByteArray
                Return tpByteArray
            Case Else
                Return Nothing
        End Select
    End Function
#End Region

#Region "Data File Functions"
    ''' <summary>
    ''' Appends a record at the tail of the data chain and returns its RBA. The slot comes from
    ''' GetDataRecFromAvail. The old tail's NextRBA is pointed at the new slot, or FData is set when
    ''' the chain is empty. The new header gets PrevRBA = old LData, NextRBA = -1 and a fresh RRN,
    ''' which is also kept in _createDataRRN. The data is written, LData is moved, and the RRN is
    ''' mapped to the RBA.
    ''' </summary>
    Private Function AddDataRec(ByVal inBuff() As Byte, ByVal inLen As Integer) As Long
        Dim curDataRBA As Long
        Dim nNewDataHdr As DataHdrRec
        Dim nLastDataHdr As DataHdrRec

        'Get a Used/New DataRec
        curDataRBA = GetDataRecFromAvail()

        ' LData of -1 means the chain has no records, so the new record becomes the head as well
        ' as the tail.
        If _HdrDyn.LData = -1 Then
            'Empty File. so new DataRec is the first and only record
            _HdrDyn.FData = curDataRBA
        Else
            'There are at least 1 dataRec already.
            nLastDataHdr = ReadDataHdr(_HdrDyn.LData)
            'add new dataRec at the end of linked list
            nLastDataHdr.NextRBA = curDataRBA
            'Write Last Rec Changed
            WriteDataHdr(_HdrDyn.LData, nLastDataHdr)
        End If

        'Create New Rec
        nNewDataHdr = New DataHdrRec(ArrUBound(IndexDesc))
        ' LData still holds the old tail here, because LData is only moved after the write, so
        ' this links the new record back to its predecessor.
        nNewDataHdr.PrevRBA = _HdrDyn.LData
        nNewDataHdr.NextRBA = -1       'End of Chain
        'Get new RRN
        nNewDataHdr.RRN = GetNextRRN()
        _createDataRRN = nNewDataHdr.RRN
        'Write New Data Hdr
        WriteDataHdr(curDataRBA, nNewDataHdr)

        ' When the static header's Encr flag is set, the same buffer array is passed through
        ' EncrRec before WriteDataData writes it.
        If _HdrStc.Encr = True Then EncrRec(inBuff, inLen)
        WriteDataData(curDataRBA, inBuff)

        'Set LData to new record
        _HdrDyn.LData = curDataRBA

        'Set 360 Page ( rrn, Seg, RBA)
        PutRRNSegRBA(nNewDataHdr.RRN, curDataRBA)

        ' The returned RBA is the slot location, not the RRN; the RRN is left in _createDataRRN.
        Return curDataRBA
    End Function

    ''' <summary>
    ''' Unlinks the record at inRBA from the doubly linked data chain, then returns its slot to the
    ''' available list. For the chain A&lt;-&gt;B&lt;-&gt;C, deleting B sets A.NextRBA to C and
    ''' C.PrevRBA to A. Deleting the only record leaves both FData and LData at -1.
    ''' </summary>
    Private Sub DeleteDataRec(ByVal inRBA As Long)
        Dim nPrevDataHdr As DataHdrRec
        Dim nDelDataHdr As DataHdrRec
        Dim nNextDataHdr As DataHdrRec

        nDelDataHdr = ReadDataHdr(inRBA)

        ' PrevRBA of -1 marks the head, so the file's first-record pointer moves to the successor
        ' instead of patching a neighbour.
        If nDelDataHdr.PrevRBA = -1 Then
            'Deleted Rec was the 1st Rec,
            _HdrDyn.FData = nDelDataHdr.NextRBA
        Else
            nPrevDataHdr = ReadDataHdr(nDelDataHdr.PrevRBA)
            nPrevDataHdr.NextRBA = nDelDataHdr.NextRBA
            WriteDataHdr(nDelDataHdr.PrevRBA, nPrevDataHdr)
        End If

        ' NextRBA of -1 marks the tail, so LData moves back to the predecessor.
        If nDelDataHdr.NextRBA = -1 Then
            'Deleted DataRec was the last rec,
            _HdrDyn.LData = nDelDataHdr.PrevRBA
        Else
            nNextDataHdr = ReadDataHdr(nDelDataHdr.NextRBA)
            nNextDataHdr.PrevRBA = nDelDataHdr.PrevRBA
            WriteDataHdr(nDelDataHdr.NextRBA, nNextDataHdr)
        End If

        'Add to DataFile to Used List
        PutDataRecToAvail(inRBA)

    End Sub
#End Region

#Region "Header Functions"
    ''' <summary>
    ''' Takes the file header lock and then reloads the dynamic header, so the in-memory FData,
    ''' LData, LastRRN and similar values reflect other users' changes. Returns an empty string on
    ''' success, otherwise a message, and converts any exception into its message. Callers release
    ''' the header through UnlockHdr at their exit label, including when this call fails.
    ''' </summary>
    Private Function GetLockHdr() As String
        Dim msg As String
        Try
            _hdrLocked = LockHdr()
            If _hdrLocked = False Then
                Return "Unable to get HdrLock"
            End If
            msg = ReadHdrDyn()
            If msg <> "" Then
                Return msg
            End If
        Catch ex As Exception
            Return ex.Message
        End Try
        ' msg is the result of ReadHdrDyn, an empty string on success.
        Return msg
    End Function
#End Region

#Region "Index Functions"
    ''' <summary>
    ''' Sets the point after which a blocked data lock is abandoned. A _RecordTimeOut of -1 means no
    ''' deadline. Otherwise the value is milliseconds from now, so 5000 set at 10:00:00 expires at
    ''' 10:00:05. It is called once before a retry loop, so the limit covers all attempts together.
    ''' </summary>
    Private Sub SetDataLockExpTime()
        Select Case _RecordTimeOut
            Case -1   'Infinite 
                _DataLockExpTime = DateTime.MaxValue
            Case Else
                _DataLockExpTime = DateTime.Now.AddMilliseconds(_RecordTimeOut)
        End Select
    End Sub

    ''' <summary>
    ''' Advances the in-memory LastRRN and returns it, so each added record gets the next number.
    ''' GetNPSeq uses LastRRN as the upper bound when it skips unmapped RRNs.
    ''' </summary>
    Private Function GetNextRRN() As Long
        'This routine is to be called during ADD record processing
        _HdrDyn.LastRRN += 1
        Return _HdrDyn.LastRRN
    End Function

    ''' <summary>
    ''' Builds a leaf marker node with the given parent and the _black colour. The Find routines
    ''' stop their descent at nodes whose Sentinial flag is set.
    ''' </summary>
    Private Function CrtSentNode(ByVal inParent As Object) As ISAMNode
        Dim pSnode As New ISAMNode
        pSnode.Parent = inParent
        pSnode.Color = _black
        pSnode.Sentinial = True

        Return pSnode
    End Function

    ''' <summary>
    ''' Maps a move code to a status. First, last, next and previous (F, L, N, P) report EOF, while
    ''' R reports NotFound. Any other code leaves _status untouched.
    ''' </summary>
    Private Sub SetFLNPStat(ByVal inNP As String)
        Select Case inNP
            Case "N", "P", "F", "L"
                _status.ErrNum = ISAMErrNum.EOF
                _status.EOF = True
                _status.ErrStr = "Begin/End of File detected."
            Case "R"
                _status.ErrNum = ISAMErrNum.NotFound
                _status.NotFound = True
                _status.ErrStr = "Record not found."
        End Select
    End Sub

    ''' <summary>
    ''' Recovers the index key of the record at DataRBA so a key position can be rebuilt from a
    ''' remembered record. It reads the data header and loads the node at NodeRBA(IndexNum). If
    ''' loading the node throws, it steps to NextRBA when inNP is "N", or to PrevRBA for any other
    ''' code, and tries again. It returns Nothing at the end of the chain, when the header cannot be
    ''' read, or when the header RRN is -1.
    ''' </summary>
    Private Function SeqToKey(ByVal inNP As String, ByVal DataRBA As Long, ByVal IndexNum As Integer) As Object
        Dim tKey As Object = Nothing
        Dim tNode As ISAMNode
        Dim tDataHdr As DataHdrRec
        Do While tKey Is Nothing
            If DataRBA = -1 Then
                Return Nothing
            End If
            Try
                tDataHdr = ReadDataHdr(DataRBA)
            Catch ex As Exception
                Return Nothing
            End Try

            ' A header RRN of -1 ends the search without stepping to a neighbour.
            If tDataHdr.RRN = -1 Then
                Return Nothing
            End If
            Try
                tNode = New ISAMNode(Me, IndexNum, tDataHdr.NodeRBA(IndexNum), -1)
                If tNode Is Nothing = False Then
                    tKey = tNode.KeyValue
                End If
            Catch ex As Exception
                If inNP = "N" Then
                    DataRBA = tDataHdr.NextRBA
                Else
                    DataRBA = tDataHdr.PrevRBA
                End If
            End Try
        Loop
        Return tKey
    End Function

    ''' <summary>
    ''' Returns the line number a new entry with this row's key should take in index IndexNum. The
    ''' search key is built with _maxLineNum, so the node found strictly below it is the last
    ''' existing entry with the same key bytes. If that node's key bytes match, its line number plus
    ''' one is returned, otherwise 1; for example, existing duplicates numbered 1 and 2 give 3. An
    ''' empty index also gives 1.
    ''' </summary>
    Private Function FindNodeHighLow(ByVal DataValue As DataRow, ByVal IndexNum As Integer) As Long
        'Returns lowest Key that Matches DataValue
        Dim tKeyBuff() As Byte
        Dim rNode As ISAMNode
        Dim tKey As ISAMKey
        Dim rVal As Long

        rVal = 1

        If _root(IndexNum) Is Nothing Then
            Return rVal
        End If
        tKeyBuff = RowToKeyBuff(DataValue, IndexNum)
        tKey = New ISAMKey(Me, IndexNum, tKeyBuff, _maxLineNum)

        'Try to get first node just LT requested one
        rNode = Nothing
        FindNodeLT(tKey, _root(IndexNum), rNode)
        If rNode Is Nothing OrElse _
          CompKey(tKeyBuff, rNode.KeyValue._keyBuff, -1, -1, IndexNum, IndexDesc, DataColDesc) <> 0 Then
            Return rVal                      ' Not found
        End If

        Return rNode.KeyValue._keyLineNum + 1
    End Function

    ''' <summary>
    ''' Exact-match search using the ISAMKey comparison operators, recursing left when the node is
    ''' greater and right when it is smaller. It reaches a sentinel and returns Nothing when no node
    ''' compares equal.
    ''' </summary>
    Private Function FindNode _
       (ByVal inKey As ISAMKey, _
        ByVal cNode As ISAMNode) _
       As ISAMNode

        'Returns Node if found
        'Nothing if node doesn't exits

        If cNode.Sentinial Then
            'Node Not Found
            Return Nothing
        End If

        If cNode.KeyValue > inKey Then
            'Desired node is to the left
            Return FindNode(inKey, cNode.Left)
        ElseIf cNode.KeyValue < inKey Then
            'Desired node is to the right
            Return FindNode(inKey, cNode.Right)
        End If

        'if Node is not left or right then must be it.
        Return cNode

    End Function

    ''' <summary>
    ''' Finds the smallest node strictly greater than inKey, carrying the best candidate so far in
    ''' rNode, so callers must pass rNode as Nothing. A Nothing inKey counts every node as greater,
    ''' which yields the leftmost node. With keys 10, 20 and 30 and inKey 20, node 20 sends the
    ''' search right and 30 is returned.
    ''' </summary>
    Private Sub FindNodeGT _
       (ByVal inKey As ISAMKey, _
        ByVal cNode As ISAMNode, _
        ByRef rNode As ISAMNode)

        'Find smallest node that is greater than inKey
        'Nothing if node doesn't exits

        If cNode.Sentinial Then
            'Node Not Found
            Exit Sub
        End If

        ' Equal keys take the Else branch and search right, which keeps the result strictly
        ' greater, so a move to the next entry never returns the current one.
        If inKey Is Nothing OrElse cNode.KeyValue > inKey Then
            'cNode is GT than inKey
            If rNode Is Nothing Then
                rNode = cNode
            ElseIf cNode.KeyValue < rNode.KeyValue Then
                rNode = cNode
            End If
            'Check Left Node for smaller value
            FindNodeGT(inKey, cNode.Left, rNode)

        Else
            'cNode <= inKey
            'Check Right Node
            FindNodeGT(inKey, cNode.Right, rNode)
        End If

    End Sub

    ''' <summary>
    ''' Mirror of FindNodeGT: finds the largest node strictly less than inKey, again accumulating in
    ''' rNode. A Nothing inKey counts every node as smaller and yields the rightmost node. Equal
    ''' keys search left.
    ''' </summary>
    Private Sub FindNodeLT _
     (ByVal inKey As ISAMKey, _
      ByVal cNode As ISAMNode, _
      ByRef rNode As ISAMNode)

        'Nothing if node doesn't exits

        If cNode.Sentinial Then
            'Node Not Found
            Exit Sub
        End If

        ' Every node that qualifies is compared with the candidate, so rNode ends as the largest
        ' qualifying node seen on the path.
        If inKey Is Nothing OrElse cNode.KeyValue < inKey Then

            If rNode Is Nothing Then
                rNode = cNode
            ElseIf cNode.KeyValue > rNode.KeyValue Then
                rNode = cNode
            End If

            'Check Right Node for even larger value
            FindNodeLT(inKey, cNode.Right, rNode)

        Else
            'Check Left Node
            FindNodeLT(inKey, cNode.Left, rNode)
        End If

    End Sub

    ''' <summary>
    ''' Reads the first, last, next or previous record (inNP = F, L, N or P) in the key order of
    ''' index IndexNum into DataValue. The position is taken from _lastKey, or rebuilt from _lastRRN
    ''' when no key is held. The neighbour is found with FindNodeGT or FindNodeLT, or by walking to
    ''' the leftmost or rightmost node. When tEOF is set, SetLastKey records the new position: the
    ''' node on success, or "B", "E" or "N" at the ends or when the position is lost.
    ''' </summary>
    Private Sub GetNPKey(ByRef DataValue As DataRow, ByVal inNP As String, ByVal IndexNum As Integer, _
           ByVal RecLock As ISAMRecLock)

        Dim DHdr As DataHdrRec
        Dim tCurNode As ISAMNode
        Dim retVal As String
        Dim tKey As Object
        Dim rtnBool As Boolean
        Dim tRBA As Long
        Dim tEOF As Boolean
        Dim retPos As String

        ' Status is reset first so that only this call's outcome is reported.
        InitStatus(False)

        If _isOpen = False Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Exit Sub
        End If

        ' A negative _OindexNum means the file has no index, so key navigation is impossible.
        If _OindexNum < 0 Then
            retVal = "File does not contain an Index."
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            Exit Sub
        End If

        'Test that KeyCols of Datarow are set and valid
        retVal = CheckDataRow(DataValue)
        If retVal <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            Exit Sub
        End If

        ' SetRecLock receives RecLock by reference, so an Open request is turned into Yes or No
        ' here, and the test after the search sees only those values.
        retVal = SetRecLock(RecLock)
        If retVal <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            Exit Sub
        End If
        ' Any data lock held from an earlier read is released before a new one is sought, and the
        ' deadline is set once for the whole retry loop.
        UnlockDataRec()
        SetDataLockExpTime()

        Do
            tCurNode = Nothing

            'Lock FileHdr
            retVal = GetLockHdr()
            If retVal <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = retVal
                GoTo Exit_Function
            End If
            Try
                'check for Empty index
                If _root(IndexNum) Is Nothing Then
                    'Index is empty (Root node is Empty
                    'Set the FLNP status
                    SetFLNPStat(inNP)
                    ' Marking the position "B" lets the exit code record a defined start position
                    ' even though no node was found.
                    tEOF = True
                    retPos = "B"
                    GoTo Exit_Function
                End If

                ' A held key is the normal starting point. When it is Nothing, _lastKeyStat tells
                ' whether the position is at the end, unset, or needs rebuilding.
                tKey = _lastKey
                Select Case inNP
                    Case "N"
                        If tKey Is Nothing Then
                            Select Case _lastKeyStat
                                ' Only "E" and "N" stop here. Any other state falls through, and
                                ' if _lastRRN is also a special value, tKey stays Nothing and
                                ' FindNodeGT returns the first entry, so a next move from the
                                ' beginning yields the first record.
                                Case "E"
                                    'At end
                                    SetFLNPStat(inNP)
                                    GoTo Exit_Function
                                Case "N"
                                    'Postion is not set
                                    _status.ErrNum = ISAMErrNum.PosLost
                                    _status.PosNotSet = True
                                    _status.ErrStr = "Position in file not set."
                                    GoTo Exit_Function
                            End Select

                            'Check for valid Last RRN
                            If (_lastRRN <> _nullRRN) And (_lastRRN <> _rrnBOF) And (_lastRRN <> _rrnEOF) Then
                                ' A real record RRN with no held key is turned back into a key
                                ' through the RRN map and SeqToKey, which steps along the data
                                ' chain past records whose index node cannot be read.
                                tRBA = GetRRNSegRBA(_lastRRN)
                                tKey = SeqToKey(inNP, tRBA, IndexNum)
                                If tKey Is Nothing Then
                                    'Position is lost
                                    _status.ErrNum = ISAMErrNum.PosLost
                                    _status.PosLost = True
                                    _status.ErrStr = "Position has been lost."
                                    ' tEOF with retPos "N" makes the exit code mark the position
                                    ' as not set after a lost position.
                                    tEOF = True
                                    retPos = "N"
                                    GoTo Exit_Function
                                End If
                            End If
                        End If
                        tCurNode = Nothing
                        FindNodeGT(tKey, _root(IndexNum), tCurNode)

                    Case "P"
                        If tKey Is Nothing Then
                            Select Case _lastKeyStat
                                ' Mirror of the next case: "B" ends the move, while other states
                                ' with a special _lastRRN leave tKey Nothing, so FindNodeLT
                                ' returns the last entry.
                                Case "B"
                                    'At beginning
                                    SetFLNPStat(inNP)
                                    GoTo Exit_Function
                                Case "N"
                                    'Postion is not set
                                    _status.ErrNum = ISAMErrNum.PosLost
                                    _status.PosNotSet = True
                                    _status.ErrStr = "Position in file not set."
                                    GoTo Exit_Function
                            End Select

                            'Check for valid Last RRN
                            If (_lastRRN <> _nullRRN) And (_lastRRN <> _rrnBOF) And (_lastRRN <> _rrnEOF) Then
                                tRBA = GetRRNSegRBA(_lastRRN)
                                tKey = SeqToKey(inNP, tRBA, IndexNum)
                                If tKey Is Nothing Then
                                    'Position is lost
                                    _status.ErrNum = ISAMErrNum.PosLost
                                    _status.PosLost = True
                                    _status.ErrStr = "Position has been deleted."
                                    tEOF = True
                                    retPos = "N"
                                    GoTo Exit_Function
                                End If
                            End If
                        End If
                        tCurNode = Nothing
                        FindNodeLT(tKey, _root(IndexNum), tCurNode)

                    Case "F"
                        tCurNode = _root(IndexNum)
                        ' The root was checked above, so the walk follows left children until the
                        ' next one is a sentinel, reaching the smallest key.
                        Do Until tCurNode Is Nothing OrElse tCurNode.Left.Sentinial
                            tCurNode = tCurNode.Left
                        Loop
                    Case "L"
                        tCurNode = _root(IndexNum)
                        ' Follows right children to reach the largest key.
                        Do Until tCurNode Is Nothing OrElse tCurNode.Right.Sentinial
                            tCurNode = tCurNode.Right
                        Loop
                End Select

            Catch ex As Exception
                retVal = ex.Message
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = retVal
                GoTo Exit_Function
            End Try

            ' No neighbour exists in that direction, so the position becomes "E" after a next move
            ' and "B" after any other move.
            If tCurNode Is Nothing Then
                SetFLNPStat(inNP)
                tEOF = True
                If inNP = "N" Then
                    retPos = "E"
                Else
                    retPos = "B"
                End If
                GoTo Exit_Function
            ElseIf RecLock = ISAMRecLock.No Then
                Exit Do
            Else
                'Record Lock was requested
                UnlockHdr()
                Try
                    rtnBool = LockDataRec(tCurNode.DataRBA)
                Catch ex As Exception
                    retVal = "Data lock error: " & ex.Message
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = retVal
                    GoTo Exit_Function
                End Try
                If rtnBool Then
                    '  Record has been successfully locked
                    Exit Do
                Else
                    ' someone else has it locked, so we need to
                    ' check if lock has expired
                    If Date.Now > _DataLockExpTime Then
                        ' Past the deadline the call fails with ResourceLocked. tEOF is still
                        ' unset, so the previous position is kept.
                        tCurNode = Nothing
                        _status.ErrNum = ISAMErrNum.ResourceLocked
                        _status.ResourceLocked = True
                        _status.ErrStr = "Cannot lock data record."
                        GoTo Exit_Function
                        ' so get out
                    End If
                    ' otherwise, wait a while and ...
                    Thread.Sleep(_LockWaitInt)
                    ' ... try the lock again
                End If
            End If
        Loop While 1 = 1

        ' After the record-lock path released the header, it is taken again before the header and
        ' data are read.
        If _hdrLocked = False Then
            retVal = GetLockHdr()
            If retVal <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = retVal
                GoTo Exit_Function
            End If
        End If

        Try
            ' The header supplies the RRN for the status, and the row is read into DataValue and
            ' kept as the held row.
            If tCurNode Is Nothing = False Then
                DHdr = ReadDataHdr(tCurNode.DataRBA)
                GetDataValue(tCurNode.DataRBA, DataValue)
                SetHoldRow(DataValue)
            End If
        Catch ex As Exception
            ' A read failure releases the record lock that was just won so it is not left held.
            UnlockDataRec()
            retVal = ex.Message
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            GoTo Exit_Function
        End Try

        _status.RRN = DHdr.RRN
        _status.OK = True
        ' Setting tEOF on success makes the exit code record the found node as the current
        ' position.
        tEOF = True

Exit_Function:
        ' Every path that reaches the label releases the header, including paths where locking
        ' failed. Early validation failures exit before the label and never touch the header lock.
        UnlockHdr()
        If tEOF = True Then
            SetLastKey(tCurNode, retPos, _status.RRN)
        End If
    End Sub

    ''' <summary>
    ''' Reads the next or previous record in data chain order, independent of any index. The
    ''' position is _lastRRN, which holds either a record's RRN or one of the markers _rrnEOF,
    ''' _rrnBOF and _nullRRN. A real RRN is turned into an RBA through the RRN map, and the chain is
    ''' then stepped one link using NextRBA or PrevRBA. The position is updated through ResetCur and
    ''' _lastRRN rather than SetLastKey.
    ''' </summary>
    Private Sub GetNPSeq(ByRef DataValue As DataRow, ByVal inNP As String, ByVal IndexNum As Integer, _
           ByVal RecLock As ISAMRecLock)

        Dim DHdr As DataHdrRec
        Dim retVal As String
        Dim rtnBool As Boolean
        Dim tOnRec As Long
        Dim tRBA As Long

        InitStatus(False)

        If _isOpen = False Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Exit Sub
        End If

        'Test that KeyCols of Datarow are set and valid
        retVal = CheckDataRow(DataValue)
        If retVal <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            Exit Sub
        End If

        retVal = SetRecLock(RecLock)
        If retVal <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            Exit Sub
        End If

        UnlockDataRec()
        SetDataLockExpTime()

        Do
            ' Lock HDr Record
            retVal = GetLockHdr()
            If retVal <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = retVal
                GoTo Exit_Function
            End If
            Try
                'Check for Begining of File
                If _HdrDyn.FData = -1 Then
                    'Empty File
                    _status.ErrNum = ISAMErrNum.EOF
                    ' FData of -1 means the chain is empty, so either direction reports EOF and
                    ' the position is set to the beginning.
                    _status.EOF = True
                    _status.ErrStr = "Begin/End of File detected."
                    ResetCur("B")
                    GoTo Exit_Function
                End If

                'Get curRRN To find Current Record
                tOnRec = _lastRRN
                If tOnRec = _rrnEOF Then
                    'At EOF  
                    If inNP = "N" Then
                        '   At end and Requested Next
                        _status.ErrNum = ISAMErrNum.EOF
                        _status.EOF = True
                        _status.ErrStr = "Begin/End of File detected."
                        ResetCur("E")
                        GoTo Exit_Function
                    Else
                        ' From the end, a previous move returns the tail record itself without
                        ' stepping.
                        tRBA = _HdrDyn.LData
                        DHdr = ReadDataHdr(tRBA)
                        tOnRec = DHdr.RRN
                    End If
                ElseIf tOnRec = _rrnBOF Then     'Begining of File
                    If inNP = "P" Then
                        '   At begining  and Requested previous
                        _status.ErrNum = ISAMErrNum.EOF
                        _status.EOF = True
                        _status.ErrStr = "Begin/End of File detected."
                        ResetCur("B")
                        GoTo Exit_Function
                    Else
                        ' From the beginning, a next move returns the head record itself.
                        tRBA = _HdrDyn.FData
                        DHdr = ReadDataHdr(tRBA)
                        tOnRec = DHdr.RRN
                    End If
                ElseIf tOnRec = _nullRRN Then     'Not Set
                    ' An unset position cannot be stepped from, so the call fails with PosNotSet.
                    ResetCur("N")
                    _status.ErrNum = ISAMErrNum.PosLost
                    _status.PosNotSet = True
                    _status.ErrStr = "Position has not been set."
                    GoTo Exit_Function
                Else                            'Normal Record
                    ' An RBA of -1 means the remembered RRN no longer maps to a record.
                    tRBA = GetRRNSegRBA(tOnRec)
                    If tRBA = -1 Then
                        'Position has been lost (Previous Record was deleted)
                        Do While tRBA = -1
                            ' Skips RRN numbers in the move's direction until one maps to a
                            ' record, stopping at 1 or LastRRN. For example, if RRN 7 is unmapped
                            ' and 8 exists, a next move returns 8 itself. The skipping follows RRN
                            ' numbers, not chain links.
                            If inNP = "N" Then
                                tOnRec += 1
                                If tOnRec > _HdrDyn.LastRRN Then
                                    _status.ErrNum = ISAMErrNum.EOF
                                    _status.EOF = True
                                    _status.ErrStr = "Begin/End of File detected."
                                    ResetCur("E")
                                    GoTo Exit_Function
                                End If
                            Else
                                tOnRec -= 1
                                If tOnRec < 1 Then
                                    _status.ErrNum = ISAMErrNum.EOF
                                    _status.EOF = True
                                    _status.ErrStr = "Begin/End of File detected."
                                    ResetCur("B")
                                    GoTo Exit_Function
                                End If
                            End If
                            tRBA = GetRRNSegRBA(tOnRec)
                        Loop
                    Else
                        ' The current record still exists, so one link is followed and -1 ends the
                        ' move.
                        DHdr = ReadDataHdr(tRBA)
                        If inNP = "N" Then
                            'Requested Next
                            tRBA = DHdr.NextRBA
                            If tRBA = -1 Then
                                ResetCur("E")
                                _status.ErrNum = ISAMErrNum.EOF
                                _status.EOF = True
                                _status.ErrStr = "Begin/End of File detected."
                                GoTo Exit_Function
                            End If
                        Else
                            'Requested previous
                            tRBA = DHdr.PrevRBA
                            If tRBA = -1 Then
                                ResetCur("B")
                                _status.ErrNum = ISAMErrNum.EOF
                                _status.EOF = True
                                _status.ErrStr = "Begin/End of File detected."
                                GoTo Exit_Function
                            End If
                        End If
                        DHdr = ReadDataHdr(tRBA)
                        tOnRec = DHdr.RRN
                    End If
                End If
            Catch ex As Exception
                retVal = ex.Message
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = retVal
                GoTo Exit_Function
            End Try

            ' Without record locking, the loop exits still holding the header. Otherwise the
            ' header is dropped, the lock is tried, and each retry recomputes the target from the
            ' unchanged _lastRRN.
            If RecLock = ISAMRecLock.No Then
                Exit Do
            Else
                'Record Lock was requested
                UnlockHdr()
                Try
                    rtnBool = LockDataRec(tRBA)
                Catch ex As Exception
                    retVal = "Data lock error: " & ex.Message
                    _status.ErrNum = ISAMErrNum.MiscErr
                    _status.MiscErr = True
                    _status.ErrStr = retVal
                    GoTo Exit_Function
                End Try
                If rtnBool = True Then
                    'Record has been successfully locked
                    Exit Do
                Else
                    'Someone else has it locked, so we need to
                    'check if lock has expired
                    If DateTime.Now > _DataLockExpTime Then
                        _status.ErrNum = ISAMErrNum.ResourceLocked
                        _status.ResourceLocked = True
                        _status.ErrStr = "Cannot lock data record."
                        GoTo Exit_Function
                    Else
                        'Otherwise, wait a while and ...
                        Thread.Sleep(_LockWaitInt)
                        'Try the lock again.
                    End If
                End If
            End If
        Loop While True

        If _hdrLocked = False Then
            retVal = GetLockHdr()
            If retVal <> "" Then
                _status.ErrNum = ISAMErrNum.MiscErr
                _status.MiscErr = True
                _status.ErrStr = retVal
                GoTo Exit_Function
            End If
        End If

        Try
            ' _lastRRN is assigned after ResetCur, so the new RRN replaces whatever ResetCur set.
            GetDataValue(tRBA, DataValue)
            SetHoldRow(DataValue)
            ResetCur("")
            _lastRRN = tOnRec
        Catch ex As Exception
            ' A read failure releases the record lock that was just acquired.
            UnlockDataRec()
            retVal = ex.Message
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = retVal
            GoTo Exit_Function
        End Try

        _status.RRN = tOnRec
        _status.OK = True

Exit_Function:
        ' Every path that reaches the label releases the header lock.
        UnlockHdr()
    End Sub

    ''' <summary>
    ''' Validates and normalises the requested lock mode, changing the caller's variable by
    ''' reference. Open becomes No for read-only access and Yes otherwise. A message is returned
    ''' only when a lock is demanded on a read-only file.
    ''' </summary>
    Private Function SetRecLock _
       (ByRef RecLock As ISAMRecLock) _
       As String

        ' A record lock requires write access, so Yes on a file opened for Read is refused before
        ' any normalisation.
        If _fileAccess = ISAMAccess.Read And RecLock = ISAMRecLock.Yes Then
            Return "Access must be ReadWrite if Record Lock is Yes."
        End If

        If RecLock = ISAMRecLock.Open Then
            If _fileAccess = ISAMAccess.Read Then
                RecLock = ISAMRecLock.No
            Else
                RecLock = ISAMRecLock.Yes
            End If
        End If
        Return ""
    End Function
#End Region

#End Region

End Class
