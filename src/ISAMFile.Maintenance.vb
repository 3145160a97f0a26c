' Maintenance routines for an ISAMFile, plus static helpers that build table and index
' descriptions, and internal record and buffer helpers. Verify checks an open, exclusive file: the
' header, each avail chain, the data chain, the data headers, the RRN segments, then each index
' tree's order and red-black shape. Reorg opens a closed file itself, creates a temporary file
' with the same attributes, re-adds every record in data-chain order, then copies that file over
' the original. Each public method first clears _rtnStr and resets _status. Messages collect in
' _rtnStr and the outcome is reported through _status.
Imports System.IO
Imports System.Text

Partial Public Class ISAMFile


#Region "declarations"

#Region "Type Name Constants"
#End Region

#End Region ' declarations

#Region "Public Functions"

    ''' <summary>
    ''' Returns the collected message lines, or Nothing when no check found a problem. Each Ver*
    ''' call returns True when it reports a problem. With StopOnErr set, the first failing check
    ''' jumps to Done; otherwise every check runs and all messages are collected. If a guard below
    ''' fails, the method returns before _status.OK is set.
    ''' </summary>
    Public Function Verify(ByVal StopOnErr As Boolean) As String()
        Dim X As Int32
        Dim V As Boolean

        _rtnStr = Nothing
        InitStatus(False)

        ' The Std edition does not offer this method, so it returns only the edition message.
        If ISAMEdition = QUAVABEXEdition.Std Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr(EdStdErrMeth("Verify"))
            Return _rtnStr
        End If

        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr("ISAMFile must be open.")
            Return _rtnStr
        End If

        If _fileShare <> ISAMShare.None Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr("File sharing must be None.")
            Return _rtnStr
        End If

        ' verify the header record.
        VerHdr()
        ' A header problem always ends the run, whatever StopOnErr says, because every later walk
        ' starts from RBAs held in the header.
        If Not _rtnStr Is Nothing Then GoTo Done

        ' for each index, verify all nodes are in the avail chain and that there are exactly the needed number of nodes.
        ' skip the root (not an avail chain member)

        For X = 0 To ArrUBound(IndexDesc)
            ' Each avail chain is walked forward from its first RBA and backward from its last, so
            ' a link that is broken in only one direction is still found.
            V = VerFwdNodeKey("Index " & IndexDesc(X).Name & ", Key Avail Chain (Fwd)",
                            X,
                            _HdrDyn.FNodeAvail(X),
                            _HdrDyn.LNodeAvail(X))
            If V And StopOnErr Then GoTo Done

            V = VerBkwNodeKey("Index " & IndexDesc(X).Name & ", Key Avail Chain (Bkw)",
                            X,
                            _HdrDyn.FNodeAvail(X),
                            _HdrDyn.LNodeAvail(X))
            If V And StopOnErr Then GoTo Done
        Next

        ' for D0 (data template record), verify all nodes are in the avail chain and that there are exactly the needed number of nodes.

        V = VerFwdDataRec("Data Avail Chain (Fwd)",
                          _HdrDyn.FDataAvail,
                          _HdrDyn.LDataAvail)
        ' The data avail chain gets the same two-way walk, from FDataAvail and LDataAvail.
        If V And StopOnErr Then GoTo Done

        V = VerBkwDataRec("Data Avail Chain (Bkw)",
                          _HdrDyn.FDataAvail,
                          _HdrDyn.LDataAvail)
        If V And StopOnErr Then GoTo Done

        ' verify the data.
        ' verify full chain for a total node count
        ' verify all nodes enumerated are in the correct sequence.

        V = VerFwdDataRec("Data Chain (Fwd)",
                          _HdrDyn.FData,
                          _HdrDyn.LData)
        If V And StopOnErr Then GoTo Done

        V = VerBkwDataRec("Data Chain (Bkw)",
                          _HdrDyn.FData,
                          _HdrDyn.LData)
        If V And StopOnErr Then GoTo Done

        ' _verNodeCount holds the count from the data chain walks just above. For example, NumRecs
        ' 10 against 9 enumerated records adds a message.
        If _verNodeCount <> _HdrDyn.NumRecs Then
            AddRtnStr("Header's node count )" & _HdrDyn.NumRecs & ") not equal to enumerated node count (" & _verNodeCount & ").")
            If StopOnErr Then GoTo Done
        End If

        ' The data headers and the RRN segments are checked next. Unlike the chain walks, these
        ' two receive StopOnErr themselves.
        V = VerDataHdrs(StopOnErr)
        If V And StopOnErr Then GoTo Done

        ' verify the RRN Chain
        V = VerRRNSeg(StopOnErr)
        If V And StopOnErr Then GoTo Done

        ' verify the root is initialized
        If _root Is Nothing OrElse _root(0) Is Nothing Then
            GoTo Done
        End If

        ' if the file is empty, skip these tests. (they will blow up.)
        For X = 0 To ArrUBound(IndexDesc)

            ' verify ordering.
            V = VerOrder(_root(X), X)
            ' Key order and node information are checked for every index before any red-black
            ' check runs.
            If V Then If StopOnErr Then GoTo Done

            V = VerNodeInfo(X, _root(X), StopOnErr)
            If V Then If StopOnErr Then GoTo Done

        Next

        For X = 0 To ArrUBound(IndexDesc)

            ' The red-black checks require a black root. VerRB then checks the colour rules, and
            ' VerBlackCount walks the black-node count for the index.
            If _root(X).Color <> _black Then
                AddRtnStr("Root is not black.")
                If StopOnErr Then GoTo Done
            End If

            V = VerRB(X, _root(X), False)
            If V Then If StopOnErr Then GoTo Done

            bCnt = VerBlackCount(_root(X), X, False)
        Next

Done:

        ' OK becomes True whenever the checks ran, even if problems were found. In that case
        ' ErrStr reads "Messages detected.", and callers must look at the returned array.
        _status.OK = True
        If Not _rtnStr Is Nothing Then _status.ErrStr = "Messages detected."
        Return _rtnStr
    End Function

    ''' <summary>
    ''' The file must be closed, because this method opens its own exclusive stream and reads the
    ''' release and both headers directly. It returns the collected messages. _status.OK is True
    ''' only after the temporary file has been copied over FileName.
    ''' </summary>
    Public Function Reorg(ByVal FileName As String) As String()
        Dim NewFile As ISAMFile = Nothing
        Dim RBA As Int64
        Dim DataValue As DataRow
        Dim DH As DataHdrRec
        Dim Msg As String
        Dim Attrs As CreateAttrs
        Dim TempName As String

        _rtnStr = Nothing
        InitStatus(False)

        If ISAMEdition = QUAVABEXEdition.Std Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr(EdStdErrMeth("Reorg"))
            Return _rtnStr
        End If

        If _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr("ISAMFile cannot be open.")
            Return _rtnStr
        End If

        _fileName = FileName
        Try
            _fs = New FileStream(_fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None, 4096)
        Catch ex As IOException When Err.LastDllError = ERROR_SHARING_VIOLATION
            AddRtnStr(ex.Message)
            _status.ErrNum = ISAMErrNum.ResourceLocked
            _status.ResourceLocked = True
            _status.ErrStr = "Errors detected."
            Return _rtnStr
        Catch ex As Exception
            AddRtnStr(ex.Message)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            Return _rtnStr
        End Try

        Msg = GetDataRel()
        If Msg <> "" Then
            AddRtnStr(Msg)
            GoTo CloseFiles
        End If

        ' Files created by a release older than _prevUpdRel are refused before any header is read.
        If _dtaRelease < _prevUpdRel Then
            Msg = "File creation release (" & _dtaRelease & ") is older than the oldest supported release (01000000)."
            AddRtnStr(Msg)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            GoTo CloseFiles
        End If

        Msg = ReadHdrStc()
        If Msg <> "" Then
            AddRtnStr(Msg)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            GoTo CloseFiles
        End If

        Msg = ReadHdrDyn()
        If Msg <> "" Then
            AddRtnStr(Msg)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            GoTo CloseFiles
        End If

        ' The blank table supplies the column layout for the new file and for the row that each
        ' record is read into.
        Msg = BldBlankTable()
        If Msg <> "" Then
            AddRtnStr(Msg)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            GoTo CloseFiles
        End If

        DataValue = _blankTable.NewRow

        ' find an unused temporary file name.
        TempName = _fileName
        ' Appends ".temp" until the name is not taken. For example, "a.dat" exists, so
        ' "a.dat.temp" is tried; if that exists too, "a.dat.temp.temp" is tried.
        Do While File.Exists(TempName)
            TempName &= ".temp"
        Loop

        Attrs = New CreateAttrs
        ' The encryption flag, key, IV, table name, MaxLenErr, application release and RRN segment
        ' size all come from the static header, so the rebuilt file keeps its settings. The index
        ' layout comes from DescToIdx.
        Attrs.Encryption = _HdrStc.Encr
        Attrs.AESIV = _HdrStc.AESIV
        Attrs.AESKey = _HdrStc.AESKey
        Attrs.TableName = _HdrStc.TableName
        Attrs.MaxLenErr = _HdrStc.MaxLenErr
        If _HdrStc.AppRelease <> "" Then Attrs.AppRelease = New Version(_HdrStc.AppRelease)
        Attrs.RRNSegSize = _HdrStc.RRNSegSize

        NewFile = New ISAMFile
        NewFile.Create(TempName, _blankTable.NewRow, DescToIdx(), Attrs, False)
        If Not NewFile.Status.OK Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr(NewFile.Status.ErrStr)
            GoTo CloseFiles
        End If

        ' The new file is opened with the current password, ReadWrite and share None, so that Add
        ' can write to it.
        NewFile.Open(TempName, ISAMAccess.ReadWrite, ISAMShare.None, _password, "")
        If Not NewFile.Status.OK Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            AddRtnStr(NewFile.Status.ErrStr)
            GoTo CloseFiles
        End If

        ' copy each record of the data chain into the new file.
        Try
            ' Follows the data chain from FData through each header's NextRBA until -1. Records
            ' therefore reach the new file in chain order and get freshly built nodes and chains.
            ' DataValue is reused; GetDataValue overwrites each of its columns on every pass.
            RBA = _HdrDyn.FData
            Do While RBA <> -1
                GetDataValue(RBA, DataValue)
                NewFile.Add(DataValue)
                DH = ReadDataHdr(RBA)
                RBA = DH.NextRBA
            Loop
        Catch ex As Exception
            AddRtnStr(ex.Message)
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Errors detected."
            GoTo CloseFiles
        End Try

        ' NewFile is set to Nothing so the CloseFiles block does not close it again. _fs is closed
        ' because it holds the original file with FileShare.None, and File.Copy must be able to
        ' overwrite that file.
        NewFile.Close()
        NewFile = Nothing
        _fs.Close()

        File.Copy(TempName, _fileName, True)
        Try
            ' A temporary file that cannot be deleted is ignored, and the result still counts as
            ' success.
            File.Delete(TempName)
        Catch ex As Exception
        End Try

        _status.OK = True

' Reached on both success and failure. It closes whichever of the two files is still open; _fs may
' already be closed here, so its Close is wrapped.
CloseFiles:

        If Not NewFile Is Nothing AndAlso NewFile.IsOpen Then NewFile.Close()

        If Not _fs Is Nothing Then
            Try
                _fs.Close()
            Catch ex As Exception
            End Try
        End If

        Return _rtnStr
    End Function

    ''' <summary>
    ''' Unlike Verify and Reorg, Clear reports only through _status.ErrStr and returns no message
    ''' array. It needs the file open with ReadWrite access and share None.
    ''' </summary>
    Public Sub Clear()
        Dim Msg As String

        _rtnStr = Nothing
        InitStatus(False)

        If ISAMEdition = QUAVABEXEdition.Std Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = EdStdErrMeth("Clear")
            Exit Sub
        End If

        If Not _isOpen OrElse (_fileAccess <> ISAMAccess.ReadWrite Or _fileShare <> ISAMShare.None) Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile must be open for access ReadWrite, share None."
            Exit Sub
        End If

        ' ResetFile returns "" on success; any other text is appended to the error string.
        Msg = ResetFile()
        If Msg <> "" Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Error resetting file:" & Msg
        Else
            _status.OK = True
        End If

    End Sub
#End Region 'Public Methods

#Region "Static Methods"

    ''' <summary>
    ''' Validates the inputs, then appends a DataColumn to the table's Columns. The name is trimmed
    ''' first, so a name of only spaces is rejected. The caption defaults to that trimmed name.
    ''' </summary>
    Public Shared Sub AddColumn(ByRef TableName As DataTable,
                                     ByVal ColumnName As String,
                                     ByVal DataType As Type,
                                     Optional ByVal MaxLen As Int32 = -1,
                                     Optional ByVal AllowNull As Boolean = False,
                                     Optional ByVal Caption As String = Nothing,
                                     Optional ByVal DftVal As Object = Nothing)

        Dim cX As DataColumn = New DataColumn
        ColumnName = Trim(ColumnName)
        If ColumnName = "" Then Throw New Exception("Column Name cannot be blank.")

        ' Types are accepted by their Type.Name matching one of the tn* constants. Any other type
        ' throws.
        Select Case DataType.Name
            Case ISAMFile.tnDecimal,
                 ISAMFile.tnInt16,
                 ISAMFile.tnInt32,
                 ISAMFile.tnInt64,
                 ISAMFile.tnString,
                 ISAMFile.tnDateTime,
                 ISAMFile.tnBoolean,
                 ISAMFile.tnByte,
                 ISAMFile.tnByteArray

            Case Else
                Throw New Exception("Column name " & ColumnName & ", Data type must be decimal, int16, int32, int64, string, datetime, boolean, byte, bytearray.")
        End Select

        cX.ColumnName = ColumnName
        cX.DataType = DataType
        cX.AllowDBNull = AllowNull

        If Caption Is Nothing Then Caption = ColumnName
        cX.Caption = Caption

        ' A default is set only when DftVal is not Nothing and its text is not empty, so an empty
        ' string is never stored as a default.
        If DftVal IsNot Nothing AndAlso DftVal.ToString <> "" Then cX.DefaultValue = DftVal

        If DataType Is GetType(String) Then
            If MaxLen < 1 Then
                Throw New Exception("Column name " & ColumnName & ", Maximum length must be specified.")
            Else
                cX.MaxLength = MaxLen
            End If
        End If

        ' Byte arrays keep their limit in ExtendedProperties under "MaxLength", because
        ' DataColumn.MaxLength applies only to text columns.
        If DataType Is GetType(Byte()) Then
            If MaxLen < 1 Then
                Throw New Exception("Column name " & ColumnName & ", Maximum length must be specified.")
            Else
                cX.ExtendedProperties.Add("MaxLength", MaxLen)
            End If
        End If

        TableName.Columns.Add(cX)

    End Sub

    ''' <summary>
    ''' Grows Idx.Idx by one entry and fills in the new last entry. For example, after two calls
    ''' Idx.Idx has length 2, and the second index sits at position 1 with no fields yet.
    ''' </summary>
    Public Shared Sub AddIndex(ByRef Idx As IdxDesc,
                            ByVal Name As String,
                            Optional ByVal AllowDupKey As Boolean = False)

        If Idx.Idx Is Nothing Then
            ReDim Idx.Idx(0)
        Else
            ReDim Preserve Idx.Idx(Idx.Idx.Length)
        End If

        With Idx.Idx(UBound(Idx.Idx))
            .Name = Name
            .AllowDupKey = AllowDupKey
            .IndexFld = Nothing
        End With
    End Sub

    ''' <summary>
    ''' Appends a field to the last index added, so AddIndex must be called first. With Idx.Idx
    ''' still Nothing, the UBound here fails.
    ''' </summary>
    Public Shared Sub AddIndexFld(ByRef Idx As IdxDesc,
                               ByVal ColumnName As String,
                               Optional ByVal AscDsc As EAD = EAD.A)

        If Idx.Idx(UBound(Idx.Idx)).IndexFld Is Nothing Then
            ReDim Idx.Idx(UBound(Idx.Idx)).IndexFld(0)
        Else
            ReDim Preserve Idx.Idx(UBound(Idx.Idx)).IndexFld(Idx.Idx(UBound(Idx.Idx)).IndexFld.Length)
        End If

        With Idx.Idx(UBound(Idx.Idx)).IndexFld(UBound(Idx.Idx(UBound(Idx.Idx)).IndexFld))
            .AscDsc = AscDsc
            .ColumnName = ColumnName
        End With
    End Sub

#End Region 'Static Methods

#Region "Custom Instance Methods"

    ''' <summary>
    ''' Clone copies the column layout without any rows, so each call returns a separate, empty
    ''' table.
    ''' </summary>
    Public Function NewTable() As DataTable
        InitStatus(False)

        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Return Nothing
        End If

        If _blankTable Is Nothing Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Table Description is not set."
            Return Nothing
        End If

        _status.OK = True
        Return _blankTable.Clone

    End Function

    ''' <summary>
    ''' The row belongs to a fresh clone, so rows handed out never attach to _blankTable itself.
    ''' </summary>
    Public Function NewRow() As DataRow

        InitStatus(False)
        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Return Nothing
        End If

        If _blankTable Is Nothing Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "Table Description is not set."
            Return Nothing
        End If

        _status.OK = True
        Return _blankTable.Clone.NewRow

    End Function

    ''' <summary>
    ''' Returns the root of index _OindexNum. A negative _OindexNum means the file has no index.
    ''' </summary>
    Public Function GetRoot() As ISAMNode
        InitStatus(False)

        Dim Msg As String

        If Not _isOpen Then
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = "ISAMFile is not open"
            Return Nothing
        End If

        If _OindexNum < 0 Then
            Msg = "File does not contain an Index."
            _status.ErrNum = ISAMErrNum.MiscErr
            _status.MiscErr = True
            _status.ErrStr = Msg
            Return Nothing
        End If

        _status.OK = True
        Return _root(_OindexNum)

    End Function

    ''' <summary>
    ''' Unlike GetRoot, this property leaves _status alone and returns Nothing when the file is
    ''' closed or has no index. IndexNum is not range-checked here.
    ''' </summary>
    Friend Default ReadOnly Property Root(ByVal IndexNum As Int32) As ISAMNode
        Get
            If Not IsOpen Then Return Nothing
            If _OindexNum < 0 Then Return Nothing
            Return _root(IndexNum)
        End Get
    End Property

    Friend Function SwapInDisk(ByVal inRBA As Int64,
                               ByVal IndexNum As Int32,
                               ByVal startPos As Int32) As Int32
        ' locates an available slot in the buffer, reads in a node or record, and returns the buffer index position.

        Dim X As Int32

        ' An out-of-range start position falls back to the lower bound of the slot dimension.
        If startPos < LBound(_NodeBuff, 2) Or startPos > UBound(_NodeBuff, 2) Then startPos = LBound(_NodeBuff, 2)

        X = startPos
        ' Searches the index's slots in a circle. For example, with bounds 0 to 7 and startPos 5,
        ' slots 5, 6, 7, 0, 1, 2, 3 and 4 are checked once each. A hit refreshes LastActTime and
        ' returns that slot.
        Do
            If _NodeBuff(IndexNum, X).Active Then
                If _NodeBuff(IndexNum, X).KeyRBA = inRBA Then
                    _NodeBuff(IndexNum, X).LastActTime = Date.Now
                    Return X
                End If
            End If
            If X = UBound(_NodeBuff, 2) Then
                X = LBound(_NodeBuff, 2)
            Else
                X += 1
            End If
            If X = startPos Then Exit Do
        Loop

        Dim AvailSlot As Int32

        ' On a miss, FindAvailSlot chooses a slot and ReadNode loads the node at inRBA into it.
        AvailSlot = FindAvailSlot(IndexNum)
        ReadNode(inRBA, IndexNum, AvailSlot)

        Return AvailSlot

    End Function

    Friend Sub GetDataValue(ByVal inRBA As Int64, ByRef DataValue As DataRow)

        Dim DataData() As Byte
        Dim X As DataRow
        Dim xV As Int32

        X = _blankTable.NewRow

        DataData = ReadDataData(inRBA)

        ' Encrypted files are decrypted before deserializing. Both failures are rethrown with the
        ' RBA added, which Reorg and Verify callers show in their messages.
        If _HdrStc.Encr Then
            Try
                DataData = DecrRec(DataData)

            Catch ex As Exception
                Throw New Exception("RBA " & inRBA & ", Decrypt error: " & ex.Message)
            End Try
        End If

        Try
            X = DesDataValue(DataData)

        Catch ex As Exception
            Throw New Exception("RBA " & inRBA & ", Error deserializing data:" & ex.Message)

        End Try

        ' Copies the columns by position into the caller's row, so DataValue needs at least as
        ' many columns as the blank table.
        For xV = 0 To X.ItemArray.Length - 1
            Try
                DataValue(xV) = X.Item(xV)

            Catch ex As Exception
                Throw New Exception("RBA " & inRBA & ", column " & xV & ", Error copying data row:" & ex.Message)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns "" on success or an error message; nothing is written when serializing or the length
    ''' check fails.
    ''' </summary>
    Friend Function PutDataValue(ByVal DataValue As DataRow, ByVal inRBA As Int64) As String

        Dim SerDataLen As Int32

        Dim srcDataValue() As Byte
        ' The buffer is always DataDataLen bytes, and the whole buffer is written whatever the
        ' serialized length.
        ReDim srcDataValue(_HdrStc.DataDataLen - 1)

        Try
            SerDataValue(DataValue, srcDataValue, SerDataLen)
        Catch ex As Exception
            Return "Error serializing data: " & ex.Message
        End Try

        If _HdrStc.Encr Then

            ' check the length (+32)
            If SerDataLen > _HdrStc.DataDataLen - _encrAddl Then Return "Serialized data is too long (" & SerDataLen & ")"
            ' For example, with DataDataLen 200 and _encrAddl 32, at most 168 serialized bytes
            ' pass the check before encryption.
            EncrRec(srcDataValue, SerDataLen)
        End If

        WriteDataData(inRBA, srcDataValue)
        Return ""

    End Function

    ''' <summary>
    ''' Moves a record's entry in one index when its key differs from the key of _holdRow. When
    ''' CompKey returns 0 for the two keys, nothing changes.
    ''' </summary>
    Private Sub ChangeNodeKey(ByVal DataValue As DataRow, ByVal IndexNum As Int32, ByVal dRBA As Int64)

        Dim DValuDH As DataHdrRec
        Dim V As Int32
        Dim newCmbKey() As Byte
        Dim holdCmbKey() As Byte
        Dim NewLineNum As Int64

        Dim hKey As ISAMKey
        Dim hNode As ISAMNode

        newCmbKey = RowToKeyBuff(DataValue, IndexNum)
        holdCmbKey = RowToKeyBuff(_holdRow, IndexNum)

        V = CompKey(newCmbKey, holdCmbKey, -1, -1, IndexNum, IndexDesc, DataColDesc)
        If V = 0 Then Exit Sub

        ' get the RRN of this record (to pass to add/delete node).

        DValuDH = ReadDataHdr(dRBA)

        ' find the existing key (using the original value first).
        ' then set each subsequent RRN
        NewLineNum = 1
        ' The old key is looked up with line number 1. The nearest lower node is tried first, then
        ' the nearest higher node, and CompKey against each one picks the path.
        hKey = New ISAMKey(Me, IndexNum, holdCmbKey, 1)
        hNode = Nothing
        FindNodeLT(hKey, _root(IndexNum), hNode)

        If Not hNode Is Nothing Then
            V = CompKey(newCmbKey, hNode.KeyValue._keyBuff, -1, -1, IndexNum, IndexDesc, DataColDesc)

            If V = 2 Then
                GoTo ReplaceKey

            ElseIf V = 0 Then
                ' The new key's line number becomes one past the line number of the lower node it
                ' matched.
                NewLineNum = hNode.KeyValue._keyLineNum + 1
                GoTo AddNewKey
            End If
        End If

        hNode = Nothing
        FindNodeGT(hKey, _root(IndexNum), hNode)

        If Not hNode Is Nothing Then
            V = CompKey(newCmbKey, hNode.KeyValue._keyBuff, -1, -1, IndexNum, IndexDesc, DataColDesc)

            If V = 1 Then
                GoTo ReplaceKey
            ElseIf V = 0 Then
                GoTo ReplaceKey
            End If
        End If

' Builds a node object at the record's existing node RBA and gives it the new key and line number.
AddNewKey:

        hKey = New ISAMKey(Me, IndexNum, newCmbKey, NewLineNum)
        hNode = New ISAMNode(Me, IndexNum, DValuDH.NodeRBA(IndexNum), -1)     ' create the ISAM file node
        hNode.KeyValue = hKey     ' add key value to ISAM file node
        Exit Sub

' Deletes the node at the record's node RBA and adds the record again for this index at data RBA
' dRBA.
ReplaceKey:

        hNode = New ISAMNode(Me, IndexNum, DValuDH.NodeRBA(IndexNum), -1)
        DeleteNode(hNode, IndexNum)
        AddNode(DataValue, IndexNum, dRBA)

    End Sub

    ''' <summary>
    ''' Clears the last key and sets the position code. "B" maps to the BOF sentinel, "E" to EOF,
    ''' and "N" or "" to the null RRN. Any other code throws.
    ''' </summary>
    Private Sub ResetCur(ByVal inPos As String)
        _lastKey = Nothing
        _lastKeyStat = inPos

        Select Case inPos

            Case "B"
                _lastRRN = _rrnBOF 'start of file
            Case "E"
                _lastRRN = _rrnEOF   'EOF
            Case "N", ""
                _lastRRN = _nullRRN
            Case Else
                Throw New Exception("Invalid ResetCur invalue:" & inPos)
        End Select

    End Sub

    Private Function FlushToDisk() As String

        Dim Msg As String

        ' The buffers are flushed before the dynamic header is written. The header is still
        ' written if a buffer flush fails, and both messages are joined with a CR/LF.
        Msg = FlushAllBuff()
        Dim Msg1 As String = WriteHdrDyn()
        If Msg1 <> "" Then
            AddMsg(Msg, Msg1, vbCrLf)
        End If

        Return Msg
    End Function

    Private Function FlushAllBuff() As String
        ' flushes all active buffers to disk.

        Dim Msg As String
        Dim X As Int32

        ' Stops at the first index whose flush fails and returns that index's message, leaving
        ' later indexes unflushed.
        For X = 0 To ArrUBound(IndexDesc)
            Msg = FlushBuff(X)
            If Msg <> "" Then Return Msg
        Next

        Return Msg
    End Function

    Private Function FlushBuff(ByVal IndexNum As Int32) As String
        ' writes every active buffer of the index that holds changes back to disk.

        Dim X As Int32

        ' Only slots that are both Active and marked Update are written. An exception stops the
        ' loop, so slots after the failing one stay unwritten.
        Try
            For X = LBound(_NodeBuff, 2) To UBound(_NodeBuff, 2)
                If _NodeBuff(IndexNum, X).Active AndAlso _NodeBuff(IndexNum, X).Update Then
                    WriteNode(_NodeBuff(IndexNum, X), IndexNum)
                End If
            Next
        Catch ex As Exception
            Return "Index " & IndexDesc(IndexNum).Name & ", Error flushing node buffers: " & ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Truncates the file to zero length, then writes an 8-byte header holding the ASCII release
    ''' string. A shorter release leaves trailing zero bytes; a release longer than 8 bytes makes
    ''' Array.Copy throw.
    ''' </summary>
    Private Sub ResetHdr()

        Dim HdrRBA() As Byte
        ReDim HdrRBA(7)

        _fs.SetLength(0)
        Dim D1 As Byte() = Encoding.ASCII.GetBytes(_dtaRelease)
        Array.Copy(D1, HdrRBA, D1.Length)
        _fs.Write(HdrRBA, 0, 8)
        _fs.Flush()
    End Sub

#End Region '  Methods

End Class
