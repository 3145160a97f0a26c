Option Explicit On

Imports System.Text

Partial Public Class ISAMFile

#Region "Private Data"

  '===============================================

#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Opens the file, retrying on sharing violations until the timeout, then checks the release
  ''' under the header lock. Returns an error text, or an empty or Nothing string on success; on
  ''' failure the stream is closed.
  ''' </summary>
  Private Function OpenDiskFile() As String
    Dim WaitStop As Date
    Dim iAccess As IO.FileAccess
    Dim iShare As IO.FileShare

    Select Case _fileAccess
      Case ISAMAccess.Read
        iAccess = IO.FileAccess.Read
      Case ISAMAccess.ReadWrite
        iAccess = IO.FileAccess.ReadWrite
    End Select

    Select Case _fileShare
      Case ISAMShare.None
        iShare = IO.FileShare.None
      Case ISAMShare.Read
        iShare = IO.FileShare.Read
      Case ISAMShare.ReadWrite
        iShare = IO.FileShare.ReadWrite
    End Select

    ' -1 means wait forever. Otherwise, with a timeout of 5000 and _LockWaitInt of 100, there are
    ' about 50 tries.
    If _openTimeOut = -1 Then
      WaitStop = Date.MaxValue
    Else
      WaitStop = Date.Now.AddMilliseconds(_openTimeOut)
    End If

    Do While True
      Try
        Dim iBuffSize As Integer

        ' Exclusive opens get the default buffer. Shared opens get an 8 byte buffer, so almost
        ' every read and write goes straight to the file.
        If iShare = IO.FileShare.None Then
          iBuffSize = 4096 ' Set to default when not known ahead of time.
        Else
          iBuffSize = _fsBuffSize
        End If

        _fs = New IO.FileStream(_fileName, IO.FileMode.Open, iAccess, iShare, iBuffSize)
        ' Only error 32 is retried; any other open failure returns at once.
        Exit Do
      Catch ex As System.IO.IOException When (ex.HResult And &HFFFF) = ERROR_SHARING_VIOLATION
        ' 32 - Another process has exclusive access to this file
        If Date.Now > WaitStop Then
          _status.ErrNum = ISAMErrNum.ResourceLocked
          _status.ResourceLocked = True
          _status.ErrStr = ex.Message
          Return _status.ErrStr
        Else
          System.Threading.Thread.Sleep(_LockWaitInt)
        End If
      Catch ex As Exception
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = ex.Message
        Return _status.ErrStr
      End Try
    Loop
    ' Make sure we can lock hdr if we want to write
    Dim bError As Boolean = False
    Dim sMsg As String
    Try
      ' The header is locked only for the release check and is always unlocked again below.
      _hdrLocked = LockHdr()
    Catch ex As Exception
      ' Coverage Exception - Don't know a case where we can open the file
      ' shared but not be able to lock the hdr - either we can get both or
      ' we cant get both (which is trapped above)
      sMsg = ex.Message
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = sMsg
      bError = True
    End Try
    If Not bError AndAlso Not _hdrLocked Then
      ' Coverage Exception - Cannot get here - see above
      sMsg = "Unable to lock Hdr"
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = sMsg
      bError = True
    End If

    ' Get DataVer
    If Not bError Then
      sMsg = GetDataRel()
      If sMsg <> "" Then
        bError = True
      Else
        ' Ordinal text comparison of two 8 digit strings.
        If _dtaRelease < _prevRelease AndAlso Not bError Then
          sMsg = "File creation release (" & _dtaRelease & ") is older than the oldest supported release (" & _prevRelease & "). Run the Reorg command or use a older version of the software."
          _status.ErrNum = ISAMErrNum.MiscErr
          _status.MiscErr = True
          _status.ErrStr = sMsg
          bError = True
        End If
      End If
    End If

    ' Unlock before closing, on both the error path and the success path.
    If _hdrLocked Then
      UnlockHdr()
    End If
    If sMsg <> "" Then
      Try
        _fs.Close()
      Catch ex As Exception
        ' Coverage Exception - Cannot get here - see above
        ' Already have error condition - no need to handle new error
      End Try
    End If
    Return sMsg
  End Function

  ''' <summary>
  ''' Reads 8 bytes at the current stream position as the release string. Returns "" when it is 8
  ''' ASCII digits; otherwise it sets _status and returns the message.
  ''' </summary>
  Private Function GetDataRel() As String
    Dim iLen As Integer
    Dim bCheckArr(7) As Byte
    Dim sStr As String

    Try
      iLen = _fs.Read(bCheckArr, 0, 8)
      If iLen <> 8 Then
        ' Coverage Exception - This error is very difficult to duplicate
        sStr = "Error retrieving Data Version: File too short."
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = sStr
        Exit Try
      End If

      _dtaRelease = Encoding.ASCII.GetString(bCheckArr, 0, 8)
      If _dtaRelease = "" Then
        ' Coverage Exception - This error is very difficult to duplicate
        sStr = "Error retrieving Data Version: Data Version is Blank."
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = sStr
        Exit Try
      End If
      If _dtaRelease.Length <> 8 Then
        ' Coverage Exception - This error is very difficult to duplicate
        sStr = "Error retrieving Data Version: Data Version is too short:" & _dtaRelease
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = sStr
        Exit Try
      End If

      ' Validate Data is numeric
      sStr = CheckDigits(_dtaRelease, False)
      If sStr <> "" Then
        ' Coverage Exception - Cannot get this error
        sStr = "Error retrieving Data Version: Data Version not digits:" & _dtaRelease
        _status.ErrNum = ISAMErrNum.MiscErr
        _status.MiscErr = True
        _status.ErrStr = sStr
        Exit Try
      End If
    Catch ex As Exception
      ' Coverage Exception - Cannot get this error
      sStr = "Error retrieving Data Version: " & ex.Message
      _status.ErrNum = ISAMErrNum.MiscErr
      _status.MiscErr = True
      _status.ErrStr = sStr
    End Try
    Return sStr
  End Function

  Private Sub XlateBytes(ByRef inBuff() As Byte, ByVal inPos As Integer, ByVal inLen As Integer)
    Dim X As Integer
    Dim iData As Integer
    Dim iStart As Integer

    iStart = inPos
    For X = 0 To inLen - 1
      ' Adding 128 modulo 256 flips the high bit, e.g. 5 becomes 133 and 200 becomes 72. Running
      ' it twice gives back the original bytes.
      iData = inBuff(iStart) + 128
      If (iData > 255) Then
        iData = iData - 256
      End If
      inBuff(iStart) = CType(iData, Byte)
      iStart = iStart + 1
    Next X
  End Sub

#Region "Node Methods"

  ''' <summary>
  ''' Returns the first inactive slot in this index's row of _NodeBuff. If every slot is active,
  ''' PageOutSlot must free one.
  ''' </summary>
  Private Function FindAvailSlot(ByVal IndexNum As Integer) As Integer
    ' This doesn't validate inputs

    Dim X As Integer

    ' Find slot
    For X = LBound(_NodeBuff, 2) To UBound(_NodeBuff, 2)
      If Not _NodeBuff(IndexNum, X).Active Then
        ' Prevent Recently defined node from being swapped out before being read/writen
        _NodeBuff(IndexNum, X).LastActTime = Date.MaxValue
        Return X
      End If
    Next X

    Return PageOutSlot(IndexNum)
  End Function

  ''' <summary>
  ''' Frees the least recently used slot of this index (the oldest LastActTime), writing it to
  ''' disk first when it holds changes, and returns its number.
  ''' </summary>
  Private Function PageOutSlot(ByVal IndexNum As Integer) As Integer
    Dim X As Integer
    Dim Oldest As Integer = LBound(_NodeBuff, 2)

    For X = LBound(_NodeBuff, 2) To UBound(_NodeBuff, 2)
      If _NodeBuff(IndexNum, X).LastActTime < _NodeBuff(IndexNum, Oldest).LastActTime Then Oldest = X
    Next X

    If _NodeBuff(IndexNum, Oldest).Update Then WriteNode(_NodeBuff(IndexNum, Oldest), IndexNum)
    _NodeBuff(IndexNum, Oldest).Active = False
    Return Oldest
  End Function

  ''' <summary>
  ''' Builds a new red node with no children in a free slot, gives it a place on disk and points
  ''' the data record's header at it. Parent is Nothing for a new root.
  ''' </summary>
  Private Function CreateNode(ByVal IndexNum As Integer, ByVal KeyBuff() As Byte, ByVal KeyLineNum As Long, _
                              ByVal DataRBA As Long, ByVal Parent As ISAMNode) As ISAMNode
    Dim X As Integer
    Dim DHdr As DataHdrRec

    X = FindAvailSlot(IndexNum)
    _NodeBuff(IndexNum, X) = New NodeBuffRec
    With _NodeBuff(IndexNum, X)
      .Active = True
      .KeyBuff = KeyBuff
      .KeyLineNum = KeyLineNum
      .DataRBA = DataRBA
      .KeyRBA = -1            ' below 1, so WriteNode takes a place from GetDskNodeFromAvail
      .Color = _red
      .LeftRBA = -1
      .RightRBA = -1
      .ParentRBA = -1
      If Parent IsNot Nothing Then .ParentRBA = Parent.RBA
      .LastActTime = Date.Now
    End With
    WriteNode(_NodeBuff(IndexNum, X), IndexNum)

    ' Delete and ChangeNodeKey find the node through the data record's header.
    DHdr = ReadDataHdr(DataRBA)
    DHdr.NodeRBA(IndexNum) = _NodeBuff(IndexNum, X).KeyRBA
    WriteDataHdr(DataRBA, DHdr)

    Return New ISAMNode(Me, IndexNum, X)
  End Function

  ''' <summary>
  ''' Pops the head of the index's free node list. An empty list (-1) returns the current file
  ''' length as the new node's RBA; the file is not extended here.
  ''' </summary>
  Private Function GetDskNodeFromAvail(ByVal IndexNum As Integer) As Long
    Dim Avail As NodeAvailRec

    If _HdrDyn.FNodeAvail(IndexNum) = -1 Then
      ' if Node Free is empty, return last RBA (have to increate node file size)
      Return _fs.Length
    Else
      Dim Ret As Long

      Avail = ReadNodeAvail(_HdrDyn.FNodeAvail(IndexNum))

      ' Any NextRBA below 1 ends the list.
      If Avail.NextRBA < 1 Then
        ' First and only Node in the list - set tree to no free nodes
        Ret = _HdrDyn.FNodeAvail(IndexNum)
        ' Both ends are reset so that PutDskNodeToAvail sees an empty list.
        _HdrDyn.FNodeAvail(IndexNum) = -1
        _HdrDyn.LNodeAvail(IndexNum) = -1
        Return Ret
      End If

      ' First Node in list, but there are more

      Dim NextNode As NodeAvailRec

      NextNode = ReadNodeAvail(Avail.NextRBA)

      ' Setup Second Node to be the First Node
      Ret = _HdrDyn.FNodeAvail(IndexNum)
      _HdrDyn.FNodeAvail(IndexNum) = Avail.NextRBA
      ' Write to Disk
      NextNode.PrevRBA = -1
      WriteNodeAvail(_HdrDyn.FNodeAvail(IndexNum), NextNode)

      Return Ret
    End If
  End Function

  ''' <summary>
  ''' Appends inRBA to the tail of the index's doubly linked free node list. Only the in-memory
  ''' header ends change; the links are written to disk.
  ''' </summary>
  Private Sub PutDskNodeToAvail(ByVal inRBA As Long, ByVal IndexNum As Integer)
    ' Ensure that RBA is in bounds (less than EOF)
    ' Ensure that IndexNum is valid

    Dim Last As NodeAvailRec
    Dim NewAvail As NodeAvailRec

    ' LNodeAvail = -1 is the empty-list test, so F and L must always be -1 together.
    If _HdrDyn.LNodeAvail(IndexNum) = -1 Then
      ' First Node To Add
      _HdrDyn.FNodeAvail(IndexNum) = inRBA
      _HdrDyn.LNodeAvail(IndexNum) = inRBA
      Last.NextRBA = -1
      Last.PrevRBA = -1
      WriteNodeAvail(inRBA, Last)
    Else
      ' Adding to end of existing list

      ' Read Last in Node Available
      Last = ReadNodeAvail(_HdrDyn.LNodeAvail(IndexNum))

      ' Link into Available Node List
      Last.NextRBA = inRBA
      ' Rewrite Last to disk
      WriteNodeAvail(_HdrDyn.LNodeAvail(IndexNum), Last)

      ' Read/setup New Node in preperation for linking to available list
      NewAvail.NextRBA = -1
      NewAvail.PrevRBA = _HdrDyn.LNodeAvail(IndexNum)
      ' Write New Node to available list on disk
      WriteNodeAvail(inRBA, NewAvail)

      ' Update Hdr Last
      _HdrDyn.LNodeAvail(IndexNum) = inRBA
    End If
  End Sub

#End Region

#Region "Data Methods"

  ''' <summary>
  ''' Pops the head of the free data list. When the list is empty, it appends one lock area of
  ''' _dataLockLen bytes at end of file and returns its start offset.
  ''' </summary>
  Private Function GetDataRecFromAvail() As Long
    Dim Avail As DataHdrRec
    Dim InitData() As Byte

    If _HdrDyn.FDataAvail = -1 Then
      InitData = InitDataLockArea()
      ' if Data Free is empty, return last RBA (have to increate data file size)
      Dim ret As Long

      ' The length is taken before the write, so it is the offset of the newly written area.
      ret = _fs.Length
      _fs.Seek(0, IO.SeekOrigin.End)
      _fs.Write(InitData, 0, _dataLockLen)
      _fs.Flush()

      Return ret
    Else
      Dim Ret As Long
      Avail = ReadDataHdr(_HdrDyn.FDataAvail)

      ' Any NextRBA below 1 ends the list.
      If Avail.NextRBA < 1 Then
        ' First and only Data in the list - set tree to no free datas
        Ret = _HdrDyn.FDataAvail
        _HdrDyn.FDataAvail = -1
        _HdrDyn.LDataAvail = -1
        Return Ret
      End If

      ' First Data in list, but there are more
      Dim NextData As DataHdrRec

      NextData = ReadDataHdr(Avail.NextRBA)

      ' Setup Second Data to be the First Data
      Ret = _HdrDyn.FDataAvail
      _HdrDyn.FDataAvail = Avail.NextRBA
      ' Write to Disk
      NextData.PrevRBA = -1
      WriteDataHdr(_HdrDyn.FDataAvail, NextData)

      Return Ret
    End If
  End Function

  ''' <summary>
  ''' Appends inRBA to the tail of the free data list. Freed headers get -1 for every NodeRBA and
  ''' for RRN, so they point at no index node and no row number.
  ''' </summary>
  Private Sub PutDataRecToAvail(ByVal inRBA As Long)
    ' Ensure that RBA is in bounds (less than EOF)

    Dim X As Integer
    ' Sized by the index count, so every index has a NodeRBA entry.
    Dim Last As New DataHdrRec(ArrUBound(IndexDesc))
    Dim NewAvail As DataHdrRec

    If _HdrDyn.LDataAvail = -1 Then
      ' First Data To Add
      _HdrDyn.FDataAvail = inRBA
      _HdrDyn.LDataAvail = inRBA

      ' Setup Avail stuff to add the Data
      Last.NextRBA = -1
      Last.PrevRBA = -1
      For X = 0 To ArrUBound(IndexDesc)
        Last.NodeRBA(X) = -1
      Next X
      Last.RRN = -1
      WriteDataHdr(inRBA, Last)
    Else
      ' Adding to end of existing list

      ' Read Last in Data Available
      Last = ReadDataHdr(_HdrDyn.LDataAvail)

      ' Link into Available Data List
      Last.NextRBA = inRBA
      ' Rewrite Last to disk
      WriteDataHdr(_HdrDyn.LDataAvail, Last)

      ' Read/setup New Data in preperation for linking to available list
      NewAvail = New DataHdrRec(ArrUBound(IndexDesc))
      NewAvail.NextRBA = -1
      NewAvail.PrevRBA = _HdrDyn.LDataAvail
      For X = 0 To ArrUBound(IndexDesc)
        NewAvail.NodeRBA(X) = -1
      Next X
      NewAvail.RRN = -1
      ' Write New Data to available list on disk
      WriteDataHdr(inRBA, NewAvail)

      ' Update Hdr Last
      _HdrDyn.LDataAvail = inRBA
    End If
  End Sub

  ''' <summary>
  ''' Builds _dataLockLen bytes of ASCII spaces, with "RW" at the start. For example, a length of 8
  ''' gives "RW" plus 6 spaces. A length below 2 makes the copy throw.
  ''' </summary>
  Private Function InitDataLockArea() As Byte()
    Dim iBArr() As Byte
    Dim sArr() As Byte
    Dim iPos As Integer

    ReDim sArr(_dataLockLen - 1)

    iBArr = Encoding.ASCII.GetBytes(Space(_dataLockLen))
    System.Array.Copy(iBArr, sArr, _dataLockLen)

    iPos = 0
    iBArr = Encoding.ASCII.GetBytes(_RecIDData)
    System.Array.Copy(iBArr, 0, sArr, iPos, iBArr.Length)
    iPos += iBArr.Length

    Return sArr
  End Function

  ''' <summary>
  ''' Layout per column, in column order: a Boolean null flag, then the value only when the flag is
  ''' False. DesDataValue must read the same layout. Strings and byte arrays are bounded by
  ''' DataColDesc(X).MaxLength.
  ''' </summary>
  Private Sub SerDataValue(ByRef DataValue As DataRow, ByRef oBuff() As Byte, ByRef oPos As Integer)
    Dim [cDate] As Date
    Dim dDec As Decimal
    Dim sInt As Short
    Dim mInt As Integer
    Dim lInt As Long
    Dim Bool As Boolean
    Dim bByte As Byte

    For X As Integer = 0 To DataValue.Table.Columns.Count - 1
      ' The null check uses the value's runtime type, not the column type.
      If DataValue(X).GetType.Name = tnDBNull Then
        PutVal(True, oBuff, oPos)
        Continue For
      End If

      PutVal(False, oBuff, oPos)
      Select Case DataValue.Table.Columns(X).DataType.Name
        Case tnDecimal
          dDec = CType(DataValue(X), Decimal)
          PutVal(dDec, oBuff, oPos)
        Case tnInt16, tnShort
          sInt = CType(DataValue(X), Short)
          PutVal(sInt, oBuff, oPos)
        Case tnInt32, tnInteger
          mInt = CType(DataValue(X), Integer)
          PutVal(mInt, oBuff, oPos)
        Case tnInt64, tnLong
          lInt = CType(DataValue(X), Long)
          PutVal(lInt, oBuff, oPos)
        Case tnDateTime
          [cDate] = CType(DataValue(X), Date)
          PutVal([cDate], oBuff, oPos)
        Case tnBoolean
          Bool = CType(DataValue(X), Boolean)
          PutVal(Bool, oBuff, oPos)
        Case tnByte
          bByte = CType(DataValue(X), Byte)
          PutVal(bByte, oBuff, oPos)
        Case tnString
          PutValStr(CType(DataValue(X), String), oBuff, oPos, _
              DataColDesc(X).MaxLength)
        Case tnByteArray
          PutValBArr(CType(DataValue(X), Byte()), oBuff, oPos, _
              DataColDesc(X).MaxLength)
      End Select
    Next X

  End Sub

  ''' <summary>
  ''' Reads the layout written by SerDataValue from offset 0 into a new row of _blankTable. Column
  ''' order and types come from _blankTable, so they must match the writer's columns.
  ''' </summary>
  Private Function DesDataValue(ByRef oBuff() As Byte) As DataRow
    Dim ret As DataRow
    Dim bArr() As Byte
    Dim [cDate] As Date
    Dim dDec As Decimal
    Dim sInt As Short
    Dim mInt As Integer
    Dim lInt As Long
    Dim Bool As Boolean
    Dim bByte As Byte
    Dim X As Integer
    Dim oPos As Integer
    Dim sStr As String

    ret = _blankTable.NewRow

    For X = 0 To ret.Table.Columns.Count - 1
      ' Bool holds the null flag here. The Boolean case reuses it only after the flag has been
      ' tested.
      GetVal(oBuff, oPos, Bool)
      If Bool Then
        ret(X) = DBNull.Value

      Else
        Select Case ret.Table.Columns(X).DataType.Name
          Case tnDecimal
            GetVal(oBuff, oPos, dDec)
            ret(X) = dDec
          Case tnInt16, tnShort
            GetVal(oBuff, oPos, sInt)
            ret(X) = sInt
          Case tnInt32, tnInteger
            GetVal(oBuff, oPos, mInt)
            ret(X) = mInt
          Case tnInt64, tnLong
            GetVal(oBuff, oPos, lInt)
            ret(X) = lInt
          Case tnDateTime
            GetVal(oBuff, oPos, [cDate])
            ret(X) = [cDate]
          Case tnBoolean
            GetVal(oBuff, oPos, Bool)
            ret(X) = Bool
          Case tnByte
            GetVal(oBuff, oPos, bByte)
            ret(X) = bByte
          Case tnString
            GetVal(oBuff, oPos, sStr, 0)
            ret(X) = sStr
          Case tnByteArray
            GetVal(oBuff, oPos, bArr, 0)
            ret(X) = bArr
        End Select
      End If
    Next X

    Return ret
  End Function

  ''' <summary>
  ''' The source row needs at least as many columns as _blankTable; values are copied by position.
  ''' </summary>
  Private Sub SetHoldRow(ByVal dRow As DataRow)
    ' Copy a new row into _holdRow - Don't hold rows from other tables
    Dim X As Integer

    _holdRow = _blankTable.NewRow()

    For X = 0 To _blankTable.Columns.Count - 1
      _holdRow(X) = dRow(X)
    Next
  End Sub

#End Region

#End Region

#Region "Table"

  ''' <summary>
  ''' Builds one column per DataColDesc entry, in the same order. Returns "" on success.
  ''' </summary>
  Private Function BldBlankTable() As String
    Dim X As Integer
    Try
      _blankTable = New DataTable(_HdrStc.TableName)
      For X = 0 To UBound(DataColDesc, 1)
        AddColumn(_blankTable, DataColDesc(X).ColumnName, NameToDataType( _
            DataColDesc(X).DataTypeName), DataColDesc(X).MaxLength, _
            DataColDesc(X).AllowDBNull, DataColDesc(X).Caption, _
            DataColDesc(X).DefaultValue)
      Next X
    Catch ex As Exception
      ' Coverage Exception - Cannot get this error
      Return "Error building data table:" & ex.Message
    End Try
    Return ""
  End Function

  ''' <summary>
  ''' Checks only the first DataColDesc.Length columns, by position. Extra columns are allowed.
  ''' Returns "" when every checked column type matches.
  ''' </summary>
  Private Function CheckDataRow(ByVal inRow As DataRow) As String
    Dim MaxLen As Integer
    Dim DispStr As String

    If inRow Is Nothing Then
      Return "DataValue cannot be nothing."
    End If
    If inRow.Table Is Nothing Then
      Return "DataValue's Table cannot be nothing."
    End If
    If inRow.Table.Columns.Count < DataColDesc.Length Then
      Return "DataValue's Table must have at least " & _
          DataColDesc.Length & " columns."
    End If

    For X As Integer = 0 To UBound(DataColDesc, 1)
      DispStr = "DataValue Column " & inRow.Table.Columns(X).ColumnName & _
          " (" & X & "), "
      Select Case DataColDesc(X).DataTypeName
        Case tnDecimal
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnDecimal
            Case Else
              Return DispStr & "Type must be " & _
                  DataColDesc(X).DataTypeName & "."
          End Select
        Case tnInt16, tnShort
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnInt16, tnShort
            Case Else
              Return DispStr & "Type must be Int16 or Short."
          End Select
        Case tnInt32, tnInteger
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnInt32, tnInteger
            Case Else
              Return DispStr & "Type must be Int32 or Integer."
          End Select
        Case tnInt64, tnLong
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnInt64, tnLong
            Case Else
              Return DispStr & "Type must be Int64 or Long."
          End Select
        Case tnDateTime
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnDateTime
            Case Else
              Return DispStr & "Type must be " & _
                  DataColDesc(X).DataTypeName & "."
          End Select
        Case tnBoolean
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnBoolean
            Case Else
              Return DispStr & "Type must be " & DataColDesc(X).DataTypeName & "."
          End Select
        Case tnByte
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnByte
            Case Else
              Return DispStr & "Type must be " & DataColDesc(X).DataTypeName & "."
          End Select
        Case tnString
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnString
              MaxLen = inRow.Table.Columns(X).MaxLength
            Case Else
              Return DispStr & "Type must be " & DataColDesc(X).DataTypeName & "."
          End Select
        Case tnByteArray
          Select Case inRow.Table.Columns(X).DataType.Name
            Case tnByteArray
              MaxLen = GetColExtMaxLen(inRow.Table.Columns(X))
            Case Else
              Return DispStr & "Type must be " & DataColDesc(X).DataTypeName & "."
          End Select

      End Select

    Next X

    Return ""
  End Function

  ''' <summary>
  ''' Assumes CheckDataRow has passed, because columns are indexed up to UBound(DataColDesc) without
  ''' a count check.
  ''' </summary>
  Private Function CheckDataRowVals(ByVal inRow As DataRow) As String
    Dim DispStr As String

    For X As Integer = 0 To UBound(DataColDesc, 1)
      DispStr = "DataValue Column " & inRow.Table.Columns(X).ColumnName & _
          " (" & X & "), "
      Select Case inRow(X).GetType.Name
        Case tnDBNull
          If Not DataColDesc(X).AllowDBNull Then
            Return DispStr & "Value cannot be DBNull."
          End If
        Case tnString
          ' Length limits are enforced only when MaxLenErr is set. Otherwise longer values pass
          ' this check.
          If _HdrStc.MaxLenErr Then
            If inRow(X).ToString.Length > DataColDesc(X).MaxLength Then
              Return DispStr & "Value's length (" & inRow(X).ToString.Length & _
                  ") is larger than the maximum allowed (" & _
                  DataColDesc(X).MaxLength & ")."
            End If
          End If
        Case tnByteArray
          If _HdrStc.MaxLenErr Then
            If inRow(X).Length > DataColDesc(X).MaxLength Then
              Return DispStr & "Value's length (" & inRow(X).Length & _
                  ") is larger than the maximum allowed (" & _
                  DataColDesc(X).MaxLength & ")."
            End If
          End If
      End Select
    Next X
    Return ""
  End Function

#End Region
End Class
