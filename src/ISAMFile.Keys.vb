' Index keys are encoded, compared, displayed and checked here, and the file header and free-node
' chains are checked for consistency. RowToKeyBuff packs an index's columns from a DataRow into a
' fixed-length buffer, writing a null flag and then the value for each field. CompKey and
' KeyBuffToStr read that same layout back in the same field order. CheckDupKeys builds keys this
' way and walks each unique index's tree to find existing entries, and BldDupKeyMsg names the
' indexes it reported. VerHdr, VerFwdNodeKey and VerBkwNodeKey record problems through AddRtnStr,
' with -1 meaning an empty pointer.
Imports System.IO
Imports System.Text

Partial Public Class ISAMFile

  ''' <summary>
  ''' Returns 0 when the keys are equal, 1 when k1 sorts after k2 and 2 when k1 sorts before k2, in
  ''' the index's own direction. Fields are compared in index order, and the first field that
  ''' differs decides the result. l1 and l2 only matter for indexes that allow duplicate keys.
  ''' </summary>
  Friend Shared Function CompKey(ByVal k1() As Byte, ByVal k2() As Byte, _
                            ByVal l1 As Long, ByVal l2 As Long, _
                            ByVal IndexNum As Integer, _
                            ByVal IndexDesc() As IndexRec, _
                            ByVal DataColDesc() As DataColRec) As Integer
    Dim Cols As IndexFldRec()
    Dim ODp1, ODp2 As Integer
    Dim v1Byte, v2Byte As Byte
    Dim v1Int16, v2Int16 As Int16
    Dim v1Int32, v2Int32 As Int32
    Dim v1Int64, v2Int64 As Int64
    Dim v1Str, v2Str As String
    Dim v1DateTime, v2DateTime As DateTime
    Dim v1Decimal, v2Decimal As Decimal
    Dim v1Boolean, v2Boolean As Boolean
    Dim v1BoolNull, v2BoolNull As Boolean
    Dim v1ByteArray(), v2ByteArray() As Byte
    Dim CompRtn As Integer
    Dim FldNum As Integer

    ' Both buffers are read with the layout RowToKeyBuff writes: for each index field, a Boolean
    ' null flag and then the value only when the flag is False. ODp1 and ODp2 start at 0 and track
    ' the read position in each buffer.
    Cols = IndexDesc(IndexNum).IndexFld

    For FldNum = 0 To Cols.Length - 1
      GetVal(k1, ODp1, v1BoolNull)
      GetVal(k2, ODp2, v2BoolNull)

      ' Under ascending order a null sorts before any value. Under descending order a null sorts
      ' after any value.
      If v1BoolNull And v2BoolNull Then
        'if both null, then they are the same, go on with the next column
      ElseIf v1BoolNull Then
        'if v1 is null and v2 is not null, return a value to make v1 < v2
        If Cols(FldNum).AscDsc = EAD.A Then
          Return 2
        Else
          Return 1
        End If
      ElseIf v2BoolNull Then
        'if v2 is null and v1 is not null, return a value to make v1 > v2
        If Cols(FldNum).AscDsc = EAD.A Then
          Return 1
        Else
          Return 2
        End If
      Else
        ' The data type of the column, not of the index field, picks which GetVal overload is
        ' used, so both buffers must hold that type at this position.
        Select Case DataColDesc(Cols(FldNum).ColNum).DataTypeName
          Case tnByte
            GetVal(k1, ODp1, v1Byte)
            GetVal(k2, ODp2, v2Byte)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Byte, v2Byte)
          Case tnInt16, tnShort
            GetVal(k1, ODp1, v1Int16)
            GetVal(k2, ODp2, v2Int16)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Int16, v2Int16)
          Case tnInt32, tnInteger
            GetVal(k1, ODp1, v1Int32)
            GetVal(k2, ODp2, v2Int32)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Int32, v2Int32)
          Case tnInt64, tnLong
            GetVal(k1, ODp1, v1Int64)
            GetVal(k2, ODp2, v2Int64)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Int64, v2Int64)
          Case tnDecimal
            GetVal(k1, ODp1, v1Decimal)
            GetVal(k2, ODp2, v2Decimal)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Decimal, v2Decimal)
          Case tnDateTime
            GetVal(k1, ODp1, v1DateTime)
            GetVal(k2, ODp2, v2DateTime)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1DateTime, v2DateTime)
          Case tnBoolean
            GetVal(k1, ODp1, v1Boolean)
            GetVal(k2, ODp2, v2Boolean)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Boolean, v2Boolean)
          Case tnString
            GetVal(k1, ODp1, v1Str, 0)
            GetVal(k2, ODp2, v2Str, 0)
            CompRtn = CompAD(Cols(FldNum).AscDsc, v1Str, v2Str)
          Case tnByteArray
            GetVal(k1, ODp1, v1ByteArray, 0)
            GetVal(k2, ODp2, v2ByteArray, 0)
            CompRtn = CompBArrAD(Cols(FldNum).AscDsc, v1ByteArray, v2ByteArray)
        End Select
        ' A zero result falls through to the next field, so only a later field can break the tie.
        If CompRtn <> 0 Then
          Return CompRtn
        End If
      End If
    Next
    ' When duplicates are allowed, keys with equal fields are ordered by their line numbers. For
    ' example, l1 = 7 and l2 = 3 returns 1. With no duplicates allowed, equal fields return 0,
    ' which is what duplicate detection relies on.
    If IndexDesc(IndexNum).AllowDupKey Then
      If l1 > l2 Then
        Return 1
      ElseIf l1 < l2 Then
        Return 2
      End If
    End If
    Return CompRtn
  End Function
  ''' <summary>
  ''' The parameters are typed Object, so = and &gt; are resolved at run time on the boxed values.
  ''' Descending order swaps 1 and 2. For example, 5 against 3 gives 1 ascending and 2 descending,
  ''' and equal values give 0 either way.
  ''' </summary>
  Private Shared Function CompAD(ByVal AD As EAD, ByVal x1 As Object, ByVal x2 As Object) As Integer
    If x1 = x2 Then
      Return 0
    End If
    If AD = EAD.A Then
      If x1 > x2 Then
        Return 1
      Else
        Return 2
      End If
    Else
      If x1 > x2 Then
        Return 2
      Else
        Return 1
      End If
    End If
  End Function
  ''' <summary>
  ''' Orders the arrays ascending first and then swaps 1 and 2 for descending. Equality stays 0.
  ''' </summary>
  Private Shared Function CompBArrAD(ByVal AD As EAD, ByVal x1() As Byte, ByVal x2() As Byte) As Integer
    Dim i As Integer
    i = CompByteArrays(x1, x2)
    If i = 0 Then Return 0
    If AD = EAD.D Then
      If i = 1 Then
        i = 2
      Else
        i = 1
      End If
    End If
    Return i
  End Function
  ''' <summary>
  ''' Returns 1 when a1 sorts after a2, 2 when it sorts before, and 0 when they are equal. Nothing
  ''' sorts below any array, and two Nothings are equal.
  ''' </summary>
  Private Shared Function CompByteArrays(ByVal a1() As Byte, ByVal a2() As Byte) As Integer
    Dim i1, i2, i, m As Integer

    If a1 Is Nothing And a2 Is Nothing Then
      Return 0
    End If

    If a2 Is Nothing Then Return 1
    If a1 Is Nothing Then Return 2

    ' UBound of an empty array is -1, so the loop is skipped and only the length tests decide.
    i1 = UBound(a1)
    i2 = UBound(a2)

    If i1 < i2 Then
      m = i1
    Else
      m = i2
    End If

    For i = 0 To m
      If a1(i) > a2(i) Then
        Return 1
      ElseIf a1(i) < a2(i) Then
        Return 2
      End If
    Next
    ' When the shared prefix matches, the longer array sorts after the shorter. For example, {1,2}
    ' against {1,2,0} returns 2.
    If i1 > i2 Then Return 1
    If i1 < i2 Then Return 2
    Return 0
  End Function
  ''' <summary>
  ''' The buffer is sized from NodeDataLen for the index, so bytes that are not written stay zero.
  ''' </summary>
  Private Function RowToKeyBuff(ByVal inRow As DataRow, ByVal IndexNum As Integer) As Byte()
    Dim ColNum, Ptr As Integer

    Dim v1Byte As Byte
    Dim v1Int16 As Int16
    Dim v1Int32 As Int32
    Dim v1Int64 As Int64
    Dim v1DateTime As DateTime
    Dim v1Decimal As Decimal
    Dim v1Boolean As Boolean
    Dim v1BoolNull As Boolean
    Dim Cnt As Integer
    Dim RetByteArray() As Byte

    ReDim RetByteArray(_HdrStc.NodeDataLen(IndexNum) - 1)

    Ptr = 0
    For Cnt = 0 To UBound(IndexDesc(IndexNum).IndexFld)
      ColNum = IndexDesc(IndexNum).IndexFld(Cnt).ColNum
      ' A DBNull column writes only its flag. This shifts the later fields forward, which is why
      ' readers must check the flag before reading a value.
      If inRow.Item(ColNum).GetType.Name = tnDBNull Then
        v1BoolNull = True
        PutVal(v1BoolNull, RetByteArray, Ptr)
      Else
        v1BoolNull = False
        PutVal(v1BoolNull, RetByteArray, Ptr)

        Dim x As IndexFldRec
        x = IndexDesc(IndexNum).IndexFld(Cnt)

        Select Case DataColDesc(x.ColNum).DataTypeName
          Case tnByteArray
            ' Byte arrays and strings are written with the column's MaxLength, which keeps them
            ' inside the fixed-size buffer.
            PutValBArr(DirectCast(inRow.Item(x.ColNum), Byte()), RetByteArray, Ptr, DataColDesc(x.ColNum).MaxLength)
          Case tnString
            PutValStr(CStr(inRow.Item(x.ColNum)), RetByteArray, Ptr, DataColDesc(x.ColNum).MaxLength)
          Case tnDecimal
            v1Decimal = CDec(inRow.Item(x.ColNum))
            PutVal(v1Decimal, RetByteArray, Ptr)
          Case tnInt16, tnShort
            v1Int16 = CShort(inRow.Item(x.ColNum))
            PutVal(v1Int16, RetByteArray, Ptr)
          Case tnInt32, tnInteger
            v1Int32 = CInt(inRow.Item(x.ColNum))
            PutVal(v1Int32, RetByteArray, Ptr)
          Case tnInt64, tnLong
            v1Int64 = CLng(inRow.Item(x.ColNum))
            PutVal(v1Int64, RetByteArray, Ptr)
          Case tnDateTime
            v1DateTime = CDate(inRow.Item(x.ColNum))
            PutVal(v1DateTime, RetByteArray, Ptr)
          Case tnBoolean
            v1Boolean = CBool(inRow.Item(x.ColNum))
            PutVal(v1Boolean, RetByteArray, Ptr)
          Case tnByte
            v1Byte = CByte(inRow.Item(x.ColNum))
            PutVal(v1Byte, RetByteArray, Ptr)
        End Select
      End If
    Next
    Return RetByteArray
  End Function
  ''' <summary>
  ''' Decodes a key buffer into a comma-separated text form for display. A null field is shown as
  ''' the tnDBNull text. For example, an Int32 of 42 followed by a null field gives "42, " plus that
  ''' text.
  ''' </summary>
  Friend Function KeyBuffToStr(ByVal IndexNum As Integer, ByVal KeyBuff() As Byte, ByVal KeyLineNum As Long) As String
    Dim bKeyBuff() As Byte
    Dim bFieldNull As Boolean
    Dim bByteVal As Byte
    Dim drtValue As DateTime
    Dim dcmValue As Decimal
    Dim i16Value As Int16
    Dim i32Value As Int32
    Dim i64Value As Int64
    Dim ValueStr, RtnVal As String
    Dim KeyBuffPtr As Integer
    Dim RetCols As Integer

    For RetCols = 0 To IndexDesc(IndexNum).IndexFld.Length - 1
      GetVal(KeyBuff, KeyBuffPtr, bFieldNull)
      If bFieldNull Then
        ValueStr = tnDBNull
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnByte Then
        GetVal(KeyBuff, KeyBuffPtr, bByteVal)
        ValueStr = bByteVal
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnInt16 _
      OrElse DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnShort Then
        GetVal(KeyBuff, KeyBuffPtr, i16Value)
        ValueStr = i16Value
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnInt32 _
      OrElse DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnInteger Then
        GetVal(KeyBuff, KeyBuffPtr, i32Value)
        ValueStr = i32Value
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnInt64 _
      OrElse DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnLong Then
        GetVal(KeyBuff, KeyBuffPtr, i64Value)
        ValueStr = i64Value
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnDecimal Then
        GetVal(KeyBuff, KeyBuffPtr, dcmValue)
        ValueStr = dcmValue
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnDateTime Then
        GetVal(KeyBuff, KeyBuffPtr, drtValue)
        ValueStr = drtValue.ToString
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnBoolean Then
        ' bFieldNull is reused here to hold the Boolean column value, not a null flag.
        GetVal(KeyBuff, KeyBuffPtr, bFieldNull)
        ValueStr = bFieldNull.ToString
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnString Then
        Dim StrValue As String
        GetVal(KeyBuff, KeyBuffPtr, StrValue, 0)
        ValueStr = StrValue
      ElseIf _
      DataColDesc(IndexDesc(IndexNum).IndexFld(RetCols).ColNum).DataTypeName = tnByteArray Then
        GetVal(KeyBuff, KeyBuffPtr, bKeyBuff, 0)
        If bKeyBuff Is Nothing Then
          ValueStr = Nothing
        Else
          ' Byte-array fields are shown as ASCII text, and a Nothing array appends nothing.
          ValueStr = System.Text.Encoding.ASCII.GetString(bKeyBuff)
        End If
      End If
      If RetCols <> 0 Then
        RtnVal &= ", "
      End If
      RtnVal &= ValueStr
    Next
    ' For duplicate-key indexes the line number is appended, because it is what tells equal keys
    ' apart in CompKey.
    If IndexDesc(IndexNum).AllowDupKey Then
      RtnVal &= ", LineNum " & KeyLineNum
    End If
    Return RtnVal
  End Function
  ''' <summary>
  ''' Returns the numbers of the unique indexes whose tree already holds the key built from
  ''' DataValue. The result is Nothing when no index clashes, when there are no indexes, or when the
  ''' first root is Nothing. HoldValue is the previous row during an update.
  ''' </summary>
  Private Function CheckDupKeys(ByVal DataValue As DataRow, ByVal HoldValue As DataRow) As Integer()
    Dim RetIdxNums() As Integer
    Dim lastNd As ISAMNode
    Dim bKeyBuff, bHldKeyBuff As Byte()
    Dim byTKey, byHKey As ISAMKey
    Dim CurNd As ISAMNode
    Dim Cnt As Integer
    Dim errstr As String

    If IndexDesc Is Nothing Then
      Return RetIdxNums
    End If
    If _root(0) = Nothing Then Return RetIdxNums
    For Cnt = 0 To UBound(_root)
      ' Indexes that allow duplicate keys are never reported, so they are skipped.
      If Not IndexDesc(Cnt).AllowDupKey Then
        Try
          bKeyBuff = RowToKeyBuff(DataValue, Cnt)
          ' The key is given line number -1. Because CompKey ignores line numbers on unique
          ' indexes, the line number does not affect matching here.
          byTKey = New ISAMKey(Me, Cnt, bKeyBuff, -1)
        Catch ex As Exception
          errstr = "Error creating key from data row:" & ex.Message
          ' Any failure while building the key is rethrown as a plain Exception whose text carries
          ' the original message.
          Throw New Exception(errstr)
        End Try

        If Not HoldValue Is Nothing Then
          Try
            bHldKeyBuff = RowToKeyBuff(HoldValue, Cnt)
            byHKey = New ISAMKey(Me, Cnt, bHldKeyBuff, -1)
          Catch ex As Exception
            errstr = "Error creating hold key from data row:" & ex.Message
            Throw New Exception(errstr)
          End Try
          ' The row keeps the same key for this index, so the match it would find is its own entry
          ' and is not a clash.
          If byTKey = byHKey Then  'this is an update
            GoTo NxtCnt
          End If
        End If

        lastNd = _root(Cnt)
        CurNd = _root(Cnt)
        ' This is a binary search down the tree until the key is found or a sentinel is reached.
        ' lastNd holds the last real node visited, and that node is the one tested afterwards.
        Do While lastNd.KeyValue <> byTKey AndAlso Not (CurNd.Sentinial)
          lastNd = CurNd
          If CurNd.KeyValue < byTKey Then
            CurNd = CurNd.Right
          Else
            CurNd = CurNd.Left
          End If
        Loop

        If lastNd.KeyValue = byTKey Then
          AddInt32(RetIdxNums, Cnt)
        End If
      End If
NxtCnt:
    Next
    Return RetIdxNums
  End Function
  ''' <summary>
  ''' Joins the names of the indexes listed in _status.DupKeyIdx, separated by ", ". It returns
  ''' Nothing when that list is Nothing.
  ''' </summary>
  Private Function BldDupKeyMsg() As String
    Dim Msg As String
    Dim i As Integer

    If _status.DupKeyIdx Is Nothing Then
      Return Msg
    End If

    For i = 0 To UBound(_status.DupKeyIdx)
      AddMsg(Msg, IndexDesc(_status.DupKeyIdx(i)).Name, ", ")
    Next
    Return Msg
  End Function

  ''' <summary>
  ''' Checks header pointers against the current stream length and against each other, and adds one
  ''' message per problem without stopping.
  ''' </summary>
  Private Sub VerHdr()
    Dim i As Integer
    Dim DataLen As Integer
    Dim b1, b2 As Boolean

    ' A data record's length is its lock area, record header and data combined. For example, FData
    ' = 1000 with DataLen = 200 in an 1100-byte file reports 1200 > 1100.
    DataLen = _dataLockLen + _dataHdrLen + _HdrStc.DataDataLen
    For i = 0 To ArrUBound(IndexDesc)
      If Not (_HdrDyn.RootRBA(i) = -1) Then
        If _HdrDyn.RootRBA(i) + _HdrStc.NodeLen(i) > _fs.Length Then
          AddRtnStr("Index " & IndexDesc(i).Name & _
                 ", Root RBA + recl (" & _HdrDyn.RootRBA(i) & _
                 ") > EOD(" & _fs.Length & ")")
        End If
      End If
      'NodeAvail RBAs
      If Not (_HdrDyn.FNodeAvail(i) = -1) Then
        If _HdrDyn.FNodeAvail(i) + _HdrStc.NodeLen(i) > _fs.Length Then
          AddRtnStr("Index " & IndexDesc(i).Name & _
                 ", First Key Avail RBA + recl (" & _HdrDyn.FNodeAvail(i) & _
                 ") > EOD (" & _fs.Length & ")")
        End If
        If _HdrDyn.LNodeAvail(i) + _HdrStc.NodeLen(i) > _fs.Length Then
          AddRtnStr("Index " & IndexDesc(i).Name & _
                 ", Last Key Avail RBA + recl (" & _HdrDyn.LNodeAvail(i) & _
                 ") > EOD (" & _fs.Length & ")")
        End If
      End If
      ' The first and last free-node pointers must be empty together or set together.
      b1 = (_HdrDyn.FNodeAvail(i) = -1)
      b2 = (_HdrDyn.LNodeAvail(i) = -1)
      If b1 <> b2 Then
        AddRtnStr("Index " & IndexDesc(i).Name & _
               ", First/Last Key Avail RBA, only 1 is null.")
      End If

      ' A set root with zero records, or an empty root with records, is reported as inconsistent.
      ' NumRecs is shared by every index.
      If Not (_HdrDyn.RootRBA(i) = -1) And _HdrDyn.NumRecs = 0 Then
        AddRtnStr("Index " & IndexDesc(i).Name & _
                ", Root node is not null, number of nodes is zero.")
      End If
      If _HdrDyn.RootRBA(i) = -1 And _HdrDyn.NumRecs > 0 Then
        AddRtnStr("Index " & IndexDesc(i).Name & _
                ", Root node is null, number of nodes is not zero.")
      End If
    Next

    'Data Avail RBAs
    If Not (_HdrDyn.FDataAvail = -1) Then
      If _HdrDyn.FDataAvail + DataLen > _fs.Length Then
        AddRtnStr("First Data Avail RBA + recl (" & _
               _HdrDyn.FDataAvail & _
               ") > EOD (" & _fs.Length & ")")
      End If
      If _HdrDyn.LDataAvail + DataLen > _fs.Length Then
        AddRtnStr("Last Data Avail RBA + recl (" & _
               _HdrDyn.LDataAvail & _
               ") > EOD (" & _fs.Length & ")")
      End If
    End If
    b1 = (_HdrDyn.FDataAvail = -1)
    b2 = (_HdrDyn.LDataAvail = -1)
    If b1 <> b2 Then
      AddRtnStr("First/Last Data Avail RBA, only 1 is null.")
    End If

    'NumRecs
    If _HdrDyn.NumRecs < 0 Then
      AddRtnStr("Number of nodes is less than zero.")
    End If

    'Data RBAs
    If Not (_HdrDyn.FData = -1) Then
      If _HdrDyn.FData + DataLen > _fs.Length Then
        AddRtnStr("First Data RBA + recl (" & _
               _HdrDyn.FData & _
               ") > EOD (" & _fs.Length & ")")
      End If
      If _HdrDyn.LData + DataLen > _fs.Length Then
        AddRtnStr("Last Data RBA + recl (" & _
               _HdrDyn.LData & _
               ") > EOD (" & _fs.Length & ")")
      End If
    End If
    b1 = (_HdrDyn.FData = -1)
    b2 = (_HdrDyn.LData = -1)
    If b1 <> b2 Then
      AddRtnStr("First/Last Data RBA, only 1 is null.")
    End If

  End Sub
  ''' <summary>
  ''' Follows a free-node chain forward from fPtr through NextRBA. It returns True and records the
  ''' first problem found, or returns False when the chain ends cleanly. When fPtr is -1 the chain
  ''' is empty and the result is False.
  ''' </summary>
  Private Function VerFwdNodeKey(ByVal ErrStr As String, _
                                 ByVal IndexNum As Integer, _
                                 ByVal fPtr As Long, _
                                 ByVal lPtr As Long) As Boolean
    Dim NodeA As NodeAvailRec
    Dim rba As Long

    _verNodeCount = 0
    rba = fPtr
    Do While rba <> -1
      ' A node may not start inside the fixed or dynamic header area, and it must fit inside the
      ' file.
      If rba < _HdrDynOffset + _HdrDyn.HdrDynLen Then
        AddRtnStr(ErrStr & ", RBA (" & rba & ") is < Header Len (" & _
                 _HdrDynOffset + _HdrDyn.HdrDynLen & ")")
        Return True
      End If
      If rba + _HdrStc.NodeLen(IndexNum) > _fs.Length Then
        AddRtnStr(ErrStr & ", RBA + recl (" & rba & ") > EOD(" & _fs.Length & ")")
        Return True
      End If
      Try
        NodeA = ReadNodeAvail(rba)
      Catch ex As Exception
        AddRtnStr("Error reading " & ErrStr & "at RBA (" & rba & "):" & ex.Message)
        Return True
      End Try
      ' Only the node whose NextRBA is -1 may be lPtr. This catches a last pointer that is missing
      ' from the chain and one that sits in the middle of it.
      If NodeA.NextRBA = -1 Then
        If rba <> lPtr Then
          AddRtnStr(ErrStr & ", Last pointer not last in chain.")
          Return True
        End If
      Else
        If rba = lPtr Then
          AddRtnStr(ErrStr & ", Last pointer set to not last in chain.")
          Return True
        End If
      End If
      _verNodeCount += 1
      ' A chain cannot hold more nodes than the file has room for, so exceeding that count means
      ' the chain loops. For example, with 64-byte nodes in a 6400-byte file, a 101st node is
      ' reported.
      If _verNodeCount * _HdrStc.NodeLen(IndexNum) > _fs.Length Then
        AddRtnStr(ErrStr & ", chain loops.")
        Return True
      End If
      rba = NodeA.NextRBA
    Loop
    Return False
  End Function
  ''' <summary>
  ''' Mirrors VerFwdNodeKey but walks backward from lPtr through PrevRBA and expects the chain to
  ''' end at fPtr. It shares the _verNodeCount field with VerFwdNodeKey, so the two must not run at
  ''' the same time.
  ''' </summary>
  Private Function VerBkwNodeKey(ByVal ErrStr As String, _
                                 ByVal IndexNum As Integer, _
                                 ByVal fPtr As Long, _
                                 ByVal lPtr As Long) As Boolean
    Dim NodeA As NodeAvailRec
    Dim rba As Long

    _verNodeCount = 0
    rba = lPtr
    Do While rba <> -1
      If rba < _HdrDynOffset + _HdrDyn.HdrDynLen Then
        AddRtnStr(ErrStr & ", RBA (" & rba & ") is < Header Len (" & _
            _HdrDynOffset + _HdrDyn.HdrDynLen & ")")
        Return True
      End If
      If rba + _HdrStc.NodeLen(IndexNum) > _fs.Length Then
        AddRtnStr(ErrStr & ", RBA + recl (" & rba & " > EOD(" & _fs.Length & ")")
        Return True
      End If
      Try
        NodeA = ReadNodeAvail(rba)
      Catch ex As Exception
        AddRtnStr("Error reading " & ErrStr & "at RBA (" & rba & "):" & ex.Message)
        Return True
      End Try
      ' The node whose PrevRBA is -1 must be fPtr, and fPtr must not appear before the end of the
      ' backward walk.
      If NodeA.PrevRBA = -1 Then
        If rba <> fPtr Then
          AddRtnStr(ErrStr & ", First pointer not last in chain.")
          Return True
        End If
      Else
        If rba = fPtr Then
          AddRtnStr(ErrStr & ", First pointer set to not last in chain.")
          Return True
        End If
      End If
      _verNodeCount += 1
      ' The same count test as the forward walk stops a backward loop.
      If _verNodeCount * _HdrStc.NodeLen(IndexNum) > _fs.Length Then
        AddRtnStr(ErrStr & ", chain loops.")
        Return True
      End If
      rba = NodeA.PrevRBA
    Loop
    Return False
  End Function
#Region "Public Constants"
#End Region
End Class
