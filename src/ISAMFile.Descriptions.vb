Imports System.IO
Imports System.Text
Imports System.Reflection

Partial Public Class ISAMFile
   
    'Generic types

    'Tokens for the supported Column types:

    'Routine initializes file and Header Only
    '   Sets encryption, AES Initialization vector and AES Key.
    '   With no indexes, NodeLen and NodeDataLen are set to Nothing.
    '   RootRBA, RRNRootRBA set to -1
    Private Function InitFileHeader(ByVal encr As Boolean, ByVal aesIV As String, ByVal aesKey As String,
                                    ByVal tableName As String, ByVal maxLenErr As Boolean,
                                    ByVal appRelease As Version, ByVal rrnSegSize As Integer) As String
        ' Fills and writes the static header, then the dynamic header, in that order; it returns
        ' "" on success, otherwise the message from WriteHdrStc, WriteHdrDyn or a caught
        ' exception.
        Dim i As Integer, rtnStr As String
        Try
            'Set up Stc values
            'Now, write out the Header Static and Dynamic
            _HdrStc.Encr = encr
            _HdrStc.AESIV = aesIV
            _HdrStc.AESKey = aesKey
            _HdrStc.TableName = tableName
            _HdrStc.MaxLenErr = maxLenErr
            If appRelease Is Nothing Then
                _HdrStc.AppRelease = ""
            Else
                _HdrStc.AppRelease = appRelease.ToString
            End If
            _HdrStc.RRNSegSize = rrnSegSize

            _HdrStc.HdrStcLen = Me.CalcHdrStcLen

            If Me.IndexDesc Is Nothing Then
                _HdrStc.NodeLen = Nothing
                _HdrStc.NodeDataLen = Nothing
            Else
                ' Each index gets one slot in NodeLen and NodeDataLen at the same position as in
                ' IndexDesc, so index i's node sizes are always read at position i.
                ReDim _HdrStc.NodeLen(UBound(Me.IndexDesc))
                ReDim _HdrStc.NodeDataLen(UBound(Me.IndexDesc))
                For i = 0 To UBound(Me.IndexDesc)
                    _HdrStc.NodeLen(i) = CalcNodeLen(i)
                    _HdrStc.NodeDataLen(i) = CalcNodeDataLen(i)
                Next i
            End If
            _HdrStc.DataDataLen = CalcDataDataLen()

            ' WriteHdrStc signals success with ""; any other text is an error message that is
            ' passed back unchanged through ErrorOut.
            rtnStr = WriteHdrStc()
            If rtnStr <> "" Then GoTo ErrorOut  'Error occured

            If IndexDesc Is Nothing Then
                _HdrDyn.RootRBA = Nothing
                _HdrDyn.FNodeAvail = Nothing
                _HdrDyn.LNodeAvail = Nothing
            Else
                ' The per-index dynamic arrays mirror IndexDesc like NodeLen does, and -1 marks an
                ' index that has no root node and no free nodes yet.
                ReDim _HdrDyn.RootRBA(UBound(Me.IndexDesc))
                ReDim _HdrDyn.FNodeAvail(UBound(Me.IndexDesc))
                ReDim _HdrDyn.LNodeAvail(UBound(Me.IndexDesc))
                For i = 0 To UBound(Me.IndexDesc)
                    _HdrDyn.RootRBA(i) = -1
                    _HdrDyn.FNodeAvail(i) = -1
                    _HdrDyn.LNodeAvail(i) = -1
                Next i
            End If

            ' The dynamic header sits right after the static one; with _HdrStcOff 0 and HdrStcLen
            ' 200 it starts at byte 200, and SetStaticVars later builds _FileDataOffset from this
            ' value.
            _HdrDynOffset = _HdrStcOff + _HdrStc.HdrStcLen  'Calculate offset of HdrDyn
            _HdrDyn.NumRecs = 0
            _HdrDyn.LastRRN = 0
            _HdrDyn.RRNRootRBA = -1
            _HdrDyn.FData = -1
            _HdrDyn.LData = -1
            _HdrDyn.FDataAvail = -1
            _HdrDyn.LDataAvail = -1
            _HdrDyn.RRNSegLast = 0  'IMPORTANT: No RRN can have a value of 0, rrn values start with 1!

            ' The length is taken only after every dynamic field and array above has its final
            ' value.
            _HdrDyn.HdrDynLen = Me.CalcHdrDynLen   'Calculate current Header Len for DynHdr

            rtnStr = WriteHdrDyn()
            If rtnStr <> "" Then GoTo ErrorOut

            ' Returning here skips ErrorOut; a failed write jumps to ErrorOut with rtnStr set, and
            ' an exception reaches it through the Catch.
            Return "" 'Successfully initialized file.
        Catch ex As Exception
            rtnStr = ex.Message
        End Try
ErrorOut:
        InitFileHeader = rtnStr
    End Function

    ''' <summary>
    ''' Column names match without regard to case, and the first match wins. A missing name throws
    ''' instead of returning a sentinel, so callers must catch, as IdxToDesc does.
    ''' </summary>
    Private Shared Function FindColumnName(ByVal inRow As DataRow, ByVal inName As String) As Integer
        Dim i As Integer
        If inRow Is Nothing Then Throw New Exception("Find Column Name: Row cannot be nothing")
        If inRow.Table Is Nothing Then Throw New Exception("Find Column Name: Row's Table cannot be nothing.")
        For i = 0 To inRow.Table.Columns.Count - 1
            If LCase(inRow.Table.Columns(i).ColumnName) = LCase(inName) Then Return i
        Next i
        Throw New Exception("Find Column Name: Column Name " + inName + " not found.")
    End Function

    ''' <summary>
    ''' Writes the count of indexes (0 when there are none). For each index it writes AllowDupKey,
    ''' the name, the field count, and then, per field, column name, column number and one ASCII
    ''' byte A or D. BuffToIndexDesc must read back in exactly this order.
    ''' </summary>
    Private Sub IndexDescToBuff(ByRef oBuff() As Byte, ByRef oPos As Integer)
        Dim x As Integer, i As Integer, inChr(0) As Byte, y As Integer
        If IndexDesc Is Nothing Then
            y = 0
            PutVal(y, oBuff, oPos)
        Else
            y = IndexDesc.Length
            PutVal(y, oBuff, oPos)
            For x = 0 To UBound(IndexDesc)
                PutVal(IndexDesc(x).AllowDupKey, oBuff, oPos)
                PutValStr(IndexDesc(x).Name, oBuff, oPos, 0)
                y = IndexDesc(x).IndexFld.Length
                PutVal(y, oBuff, oPos)
                For i = 0 To UBound(IndexDesc(x).IndexFld)
                    PutValStr(IndexDesc(x).IndexFld(i).ColumnName, oBuff, oPos, 0)
                    PutVal(IndexDesc(x).IndexFld(i).ColNum, oBuff, oPos)
                    Select Case IndexDesc(x).IndexFld(i).AscDsc
                        Case EAD.A
                            inChr = System.Text.Encoding.ASCII.GetBytes("A")
                        Case EAD.D
                            inChr = System.Text.Encoding.ASCII.GetBytes("D")
                    End Select
                    ' The direction is stored as a single raw byte rather than through PutVal, so
                    ' oPos is advanced by hand.
                    oBuff(oPos) = inChr(0)
                    oPos += 1
                Next i
            Next x
        End If
    End Sub

    ''' <summary>
    ''' Reads the layout written by IndexDescToBuff. y first holds the index count and is then
    ''' reused for each index's field count, which is harmless because the outer loop bound comes
    ''' from the array.
    ''' </summary>
    Private Sub BuffToIndexDesc(ByRef inBuff() As Byte, ByRef tPos As Integer)
        Dim x As Integer, i As Integer, s As String, y As Integer

        GetVal(inBuff, tPos, y)
        If y = 0 Then
            IndexDesc = Nothing
        Else
            ' The stored value is a count, not an upper bound; a count of 3 gives indexes 0 to 2.
            ReDim Me.IndexDesc(y - 1)
            For x = 0 To UBound(IndexDesc)
                GetVal(inBuff, tPos, Me.IndexDesc(x).AllowDupKey)
                GetVal(inBuff, tPos, Me.IndexDesc(x).Name, 0)
                GetVal(inBuff, tPos, y)
                ReDim Me.IndexDesc(x).IndexFld(y - 1)
                For i = 0 To UBound(IndexDesc(x).IndexFld)
                    GetVal(inBuff, tPos, Me.IndexDesc(x).IndexFld(i).ColumnName, 0)
                    GetVal(inBuff, tPos, Me.IndexDesc(x).IndexFld(i).ColNum)
                    ' The direction byte is read by hand to match the raw byte written by
                    ' IndexDescToBuff, and tPos is moved past it.
                    s = System.Text.Encoding.ASCII.GetString(inBuff, tPos, 1)
                    tPos += 1
                    Select Case s
                        Case "A"
                            IndexDesc(x).IndexFld(i).AscDsc = ISAMFile.EAD.A
                        Case "D"
                            IndexDesc(x).IndexFld(i).AscDsc = ISAMFile.EAD.D
                    End Select
                Next i
            Next x
        End If
    End Sub

    'Converts DataDesc to indexRec and colDesc arrays.
    Private Function DataRowToDesc(ByVal DataDesc As DataRow) As String
        ' Only the schema of the row's table is used, never its values. Each column becomes one
        ' DataColDesc entry, and the first problem found ends the call with its message, leaving
        ' DataColDesc only partly filled.
        Dim i As Integer, a As Integer, s As String
        If DataDesc Is Nothing Then
            Return "Data row cannot be Nothing."
        End If
        If DataDesc.Table Is Nothing Then
            Return "Data row's table cannot be Nothing."
        End If
        If DataDesc.Table.Columns.Count = 0 Then
            Return "Data row's table must contain at least 1 Column."
        End If

        ReDim DataColDesc(DataDesc.Table.Columns.Count - 1)
        For i = 0 To DataDesc.Table.Columns.Count - 1
            DataColDesc(i).AllowDBNull = DataDesc.Table.Columns(i).AllowDBNull
            DataColDesc(i).DefaultValue = DataDesc.Table.Columns(i).DefaultValue.ToString
            DataColDesc(i).Caption = DataDesc.Table.Columns(i).Caption.ToString
            DataColDesc(i).ColumnName = DataDesc.Table.Columns(i).ColumnName
            DataColDesc(i).DataTypeName = DataDesc.Table.Columns(i).DataType.Name
            'Check Data types
            s = DataColDesc(i).DataTypeName
            ' The check runs in two stages: first against all supported types, then, for the Std
            ' edition, a narrower set without DateTime, Boolean, Byte or byte array.
            Select Case s
                Case tnShort, tnInt16, tnInteger, tnInt32, tnLong, tnInt64, tnString, tnDecimal, tnDateTime, tnBoolean, tnByte, tnByteArray
                    ' Do nothing here, these are all supported types
                Case Else
                    Return "Column " & DataColDesc(i).ColumnName & ", Data Type " & DataColDesc(i).DataTypeName & " not supported."
            End Select
            If ISAMEdition = QUAVABEXEdition.Std Then
                s = DataColDesc(i).DataTypeName
                Select Case s
                    Case tnShort, tnInt16, tnInteger, tnInt32, tnLong, tnInt64, tnString, tnDecimal
                        ' Do nothing here, these are all good types for the standard edition
                    Case Else
                        Return EdStdErrType(DataColDesc(i).DataTypeName)
                End Select
            End If
            ' DataColumn.MaxLength is -1 unless it is set, so a string column must have an
            ' explicit positive MaxLength or it is rejected.
            If DataColDesc(i).DataTypeName = tpString.Name Then
                'Both String and ByteArray use the MaxLength for limiting field sizes
                If DataDesc.Table.Columns(i).MaxLength < 1 Then Return "Column " & DataColDesc(i).ColumnName _
                        & ", MaxLength must be > 0."
                DataColDesc(i).MaxLength = DataDesc.Table.Columns(i).MaxLength
            End If
            ' Byte array columns take their limit from the column's "MaxLength" extended property,
            ' where 0 means missing or unreadable. Types other than string and byte array keep
            ' MaxLength 0.
            If DataColDesc(i).DataTypeName = tpByteArray.Name Then
                a = GetColExtMaxLen(DataDesc.Table.Columns(i))
                If a < 1 Then Return "Column " & DataColDesc(i).ColumnName & ", Extended Property MaxLength must be > 0."
                DataColDesc(i).MaxLength = a
            End If
        Next i
        Return ""
    End Function

    'Converts Idx to IndexRec and colDesc arrays for index.
    Private Function IdxToDesc(ByVal IdxDesc As IdxDesc) As String
        'And this is ^why^ Blank Tables exist.
        Dim DataDesc As DataRow = _blankTable.NewRow
        ' Column names are resolved against a new row of _blankTable, so that table must already
        ' hold the data columns before this runs.
        Dim i As Integer, a As Integer, ErrStr As String, ColNum As Integer

        ' An Idx of Nothing means the file has no indexes. That is also what DescToIdx returns in
        ' that case, so the round trip holds.
        If IdxDesc.Idx Is Nothing Then
            IndexDesc = Nothing
            Return ""
        End If
        ' The limit counts entries in Idx, that is, the indexes themselves.
        If IdxDesc.Idx.Length > 100 Then
            Return "Index Description's Idx cannot have more than 100 fields."
        End If

        If ISAMEdition = QUAVABEXEdition.Std Then
            If IdxDesc.Idx.Length > 1 Then
                Return EdStdErrFeat("Mutiple Indicies")
            End If
        End If

        ReDim IndexDesc(UBound(IdxDesc.Idx))
        For i = 0 To UBound(IdxDesc.Idx)
            ErrStr = "Index number " & i & ", "

            If ISAMEdition = QUAVABEXEdition.Std Then
                If IdxDesc.Idx(i).AllowDupKey Then
                    Return ErrStr & EdStdErrFeat("Duplicate Keys")
                End If
            End If

            IndexDesc(i).AllowDupKey = IdxDesc.Idx(i).AllowDupKey

            ' IdxDesc is passed by value, but Idx is an array, so trimming here also changes the
            ' caller's array elements.
            IdxDesc.Idx(i).Name = Trim(IdxDesc.Idx(i).Name)
            If IdxDesc.Idx(i).Name = "" Then Return ErrStr & "Name cannot be blank."
            If IdxDesc.Idx(i).Name.Length > 512 Then Return ErrStr & "Name cannot cannot be longer than 512 characters."
            ' Earlier names have already been trimmed by this point, so " Key" and "key" count as
            ' the same name.
            For a = 0 To i - 1
                If LCase(IdxDesc.Idx(a).Name) = LCase(IdxDesc.Idx(i).Name) Then
                    Return ErrStr & "Name already used in index " & a
                End If
            Next a
            IndexDesc(i).Name = IdxDesc.Idx(i).Name
            If IdxDesc.Idx(i).IndexFld Is Nothing Then Return ErrStr & "Fields cannot be Nothing."
            ReDim IndexDesc(i).IndexFld(UBound(IdxDesc.Idx(i).IndexFld))
            For a = 0 To UBound(IdxDesc.Idx(i).IndexFld)
                ErrStr = "Index number " & i & " Fld number " & a & ", "

                If ISAMEdition = QUAVABEXEdition.Std Then
                    If IdxDesc.Idx(i).IndexFld(a).AscDsc = ISAMFile.EAD.D Then
                        Return ErrStr & EdStdErrFeat("Descending Key")
                    End If
                End If

                IndexDesc(i).IndexFld(a).AscDsc = IdxDesc.Idx(i).IndexFld(a).AscDsc
                IdxDesc.Idx(i).IndexFld(a).ColumnName = Trim(IdxDesc.Idx(i).IndexFld(a).ColumnName)
                ' ColNum is borrowed as the loop counter before FindColumnName gives it its real
                ' value.
                For ColNum = 0 To a - 1
                    If LCase(IdxDesc.Idx(i).IndexFld(ColNum).ColumnName) = LCase(IdxDesc.Idx(i).IndexFld(a).ColumnName) Then
                        Return ErrStr & "Column Name already used at fld " & ColNum
                    End If
                Next ColNum
                IndexDesc(i).IndexFld(a).ColumnName = IdxDesc.Idx(i).IndexFld(a).ColumnName
                Try
                    ' FindColumnName's exception is turned into a message that names the missing
                    ' column.
                    ColNum = FindColumnName(DataDesc, IdxDesc.Idx(i).IndexFld(a).ColumnName)
                Catch ex As Exception
                    Return ErrStr & "Column " & IdxDesc.Idx(i).IndexFld(a).ColumnName & " not found in Data value."
                End Try
                IndexDesc(i).IndexFld(a).ColNum = ColNum
            Next a
        Next i
        Return ""
    End Function

    'Converts IndexRec arrays back to an Idx description.
    Private Function DescToIdx() As IdxDesc
        ' This is the inverse of IdxToDesc. ColNum is not copied back because IdxToDesc looks it
        ' up again from the column name.
        Dim i As Integer, d As IdxDesc, a As Integer
        If IndexDesc Is Nothing Then
            Return d
        End If
        ReDim d.Idx(UBound(Me.IndexDesc))
        For i = 0 To UBound(Me.IndexDesc)
            d.Idx(i).AllowDupKey = IndexDesc(i).AllowDupKey
            d.Idx(i).Name = IndexDesc(i).Name
            ReDim d.Idx(i).IndexFld(UBound(IndexDesc(i).IndexFld))
            For a = 0 To UBound(d.Idx(i).IndexFld)
                d.Idx(i).IndexFld(a).AscDsc = IndexDesc(i).IndexFld(a).AscDsc
                d.Idx(i).IndexFld(a).ColumnName = IndexDesc(i).IndexFld(a).ColumnName
            Next a
        Next i
        Return d
    End Function

    'Gets value in extended properties "MaxLength"
    'For MaxLength of DataColRec
    Private Function GetColExtMaxLen(ByVal inCol As DataColumn) As Integer
        Try 'Guard against a missing or corrupted extended property
            ' ExtendedProperties returns Nothing for a missing key, which converts to 0. A value
            ' that cannot convert throws and also yields 0, and DataRowToDesc rejects both cases.
            Return inCol.ExtendedProperties.Item("MaxLength")
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the column count, then for each column AllowDBNull, Caption, ColumnName,
    ''' DataTypeName, DefaultValue and MaxLength. BuffToDataColDesc reads them back in the same
    ''' order, and DataColDesc must already be filled because its Length is read directly.
    ''' </summary>
    Private Sub DataColDescToBuff(ByRef oBuff() As Byte, ByRef oPos As Integer)
        Dim i As Integer, inChr(0) As Byte, y As Integer

        y = DataColDesc.Length
        PutVal(y, oBuff, oPos)
        For i = 0 To UBound(DataColDesc)
            PutVal(DataColDesc(i).AllowDBNull, oBuff, oPos)
            PutValStr(DataColDesc(i).Caption, oBuff, oPos, 0)
            PutValStr(DataColDesc(i).ColumnName, oBuff, oPos, 0)
            PutValStr(DataColDesc(i).DataTypeName, oBuff, oPos, 0)
            PutValStr(DataColDesc(i).DefaultValue, oBuff, oPos, 0)
            y = DataColDesc(i).MaxLength
            PutVal(y, oBuff, oPos)
        Next i
    End Sub

    ''' <summary>
    ''' On success s is never assigned, so Nothing is returned; VB's = treats Nothing as equal to
    ''' "", so callers testing for "" see success.
    ''' </summary>
    Private Function BuffToDataColDesc(ByRef inBuff() As Byte, ByRef tPos As Integer) As String
        Dim i As Integer, s As String, BufItmCnt As Integer
        Try
            GetVal(inBuff, tPos, BufItmCnt)
            ' A stored count of 0 gives ReDim(-1), which is an empty array.
            ReDim DataColDesc(BufItmCnt - 1)
            For i = 0 To UBound(DataColDesc)
                GetVal(inBuff, tPos, DataColDesc(i).AllowDBNull)
                GetVal(inBuff, tPos, DataColDesc(i).Caption, 0)
                GetVal(inBuff, tPos, DataColDesc(i).ColumnName, 0)
                GetVal(inBuff, tPos, DataColDesc(i).DataTypeName, 0)
                GetVal(inBuff, tPos, DataColDesc(i).DefaultValue, 0)
                GetVal(inBuff, tPos, DataColDesc(i).MaxLength)
            Next i
        Catch ex As Exception
            s = ex.Message
        End Try
        Return s
    End Function

    'Maintenance subs.
    Private Sub SetStaticVars()
        Dim i As Integer, y As Integer
        ' The IV and key strings from the header are passed through BlankPad with 32 and converted
        ' to ASCII bytes.
        _IV = System.Text.Encoding.ASCII.GetBytes(BlankPad(_HdrStc.AESIV, 32))
        _Key = System.Text.Encoding.ASCII.GetBytes(BlankPad(_HdrStc.AESKey, 32))
        ' The work buffer exists only for encrypted files and is sized to the largest of
        ' DataDataLen and each NodeLen, plus 100. For example, DataDataLen 300 with node lengths
        ' 120 and 450 gives 0 to 550. The loop bound uses NodeDataLen because InitFileHeader sizes
        ' it the same as NodeLen.
        If _HdrStc.Encr Then
            y = _HdrStc.DataDataLen
            If Not _HdrStc.NodeDataLen Is Nothing Then
                For i = 0 To UBound(_HdrStc.NodeDataLen)
                    If Me._HdrStc.NodeLen(i) > y Then y = Me._HdrStc.NodeLen(i)
                Next i
            End If
            ReDim _WorkBuff(y + 100)
        End If

        bCnt = 0
        _rrnNodeLen = CalcRRNNodeLen()

        If IndexDesc Is Nothing Then
            _root = Nothing
        Else
            ReDim _root(UBound(IndexDesc))
        End If

        _dataHdrLen = Me.CalcDataHdrLen
        ' The data area of a record starts right after its header.
        _dataDataOffset = _dataHdrOffset + _dataHdrLen

        _FileDataOffset = _HdrDynOffset + _HdrDyn.HdrDynLen  'Note: _HdrDynOffset must be done before this!
    End Sub

    'Reloads the root nodes from the header so that no updates are lost.
    Private Sub ResetWorkVars()
        ' Root nodes are rebuilt from the current dynamic header, so they match what was last
        ' written. A RootRBA of -1 or 0 both leave that index without a root.
        Dim i As Integer
        For i = 0 To ArrUBound(Me.IndexDesc)
            If _HdrDyn.RootRBA(i) > 0 Then
                _root(i) = New ISAMNode(Me, i, _HdrDyn.RootRBA(i), -1)
            Else
                Me._root(i) = Nothing
            End If
        Next i

        If _HdrDyn.RRNRootRBA = -1 Then
            Me._rrnSegRoot = Nothing
        Else
            ' The RRN segment tree is rebuilt from its stored root address; -1 means the tree is
            ' still empty.
            SetRRNRoot(New RRNSegNode(Me, _HdrDyn.RRNRootRBA, -1))
        End If
        Me._rtnStr = Nothing
    End Sub

End Class
