Option Strict On
Imports System.Text

Partial Public Class ISAMFile


#Region " Private Declarations "

   ' this is the data that is written to the first block of the file. It
   ' contains key structural information.

   ' this is the dynamic information that records changes to the data file.
   ' it is rewritten everytime a record in the data file changes.
   ' descriptors for each index
   ' descriptors for each data column

   ' data type names of the columns
#End Region

#Region " Private Methods "

#Region " Buffer Put/Get Methods "

   Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Date)
      Dim tl As Long
      GetVal(inBuff, inPos, tl)
      outVal = Date.FromBinary(tl)
   End Sub

   Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Decimal)
      ' Reads back the 16 bytes that PutVal(Decimal) writes: four Int32 in Decimal.GetBits order.
      Dim ia(3) As Integer
      For ti As Integer = 0 To 3
         GetVal(inBuff, inPos, ia(ti))
      Next
      outVal = New Decimal(ia)
   End Sub

   Private Overloads Shared Sub GetValStrFixed(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As String, ByVal ReadLen As Integer)
      ' Reads exactly ReadLen bytes, so any zero padding comes back as NUL characters.
      outVal = System.Text.Encoding.ASCII.GetString(inBuff, inPos, ReadLen)
      inPos += ReadLen
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Boolean, ByRef oBuff() As Byte, ByRef oPos As Integer)
      If inVal Then
         oBuff(oPos) = 1
      Else
         oBuff(oPos) = 0
      End If
      oPos += 1
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Byte, ByRef oBuff() As Byte, ByRef oPos As Integer)
      oBuff(oPos) = inVal
      oPos += 1
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Date, ByRef oBuff() As Byte, ByRef oPos As Integer)
      Dim tl As Long
      ' ToBinary keeps the DateTime Kind in 8 bytes, and GetVal(Date) restores it with FromBinary.
      tl = inVal.ToBinary
      PutVal(tl, oBuff, oPos)
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Decimal, ByRef oBuff() As Byte, ByRef oPos As Integer)
      ' GetBits always yields 4 Int32 values, so a Decimal takes 16 bytes, the value of
      ' _decimalLen.
      Dim ia() As Integer = Decimal.GetBits(inVal)
      For ti As Integer = 0 To 3
         PutVal(ia(ti), oBuff, oPos)
      Next
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Int16, ByRef oBuff() As Byte, ByRef oPos As Integer)
      ' BitConverter uses the machine's native byte order, and GetVal must read with the same
      ' order.
      Dim ba() As Byte = BitConverter.GetBytes(inVal)
      Array.Copy(ba, 0, oBuff, oPos, ba.Length)
      oPos += ba.Length
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Int32, ByRef oBuff() As Byte, ByRef oPos As Integer)
      Dim ba() As Byte = BitConverter.GetBytes(inVal)
      Array.Copy(ba, 0, oBuff, oPos, ba.Length)
      oPos += ba.Length
   End Sub

   Private Overloads Sub PutVal(ByVal inVal As Int64, ByRef oBuff() As Byte, ByRef oPos As Integer)
      Dim ba() As Byte = BitConverter.GetBytes(inVal)
      Array.Copy(ba, 0, oBuff, oPos, ba.Length)
      oPos += ba.Length
   End Sub

   Private Overloads Sub PutValStr(ByVal inVal As String, ByRef oBuff() As Byte, ByRef oPos As Integer, Optional ByVal MaxLen As Integer = 0)
      Dim ByteLen As Integer

      ' Nothing and an empty string both store length 0 and cannot be told apart when read back.
      If inVal Is Nothing Then
         ByteLen = 0
         PutVal(ByteLen, oBuff, oPos)
      Else
         Dim tba = System.Text.Encoding.ASCII.GetBytes(inVal)
         ByteLen = tba.Length
         ' MaxLen 0 means no limit. Otherwise the bytes are cut to MaxLen, and the stored length
         ' is the cut length.
         If MaxLen > 0 Then
            If ByteLen > MaxLen Then
               ByteLen = MaxLen
            End If
         End If
         PutVal(ByteLen, oBuff, oPos)
         Array.Copy(tba, 0, oBuff, oPos, ByteLen)
         oPos += ByteLen
      End If

   End Sub

   Private Overloads Sub PutValBArr(ByVal inVal() As Byte, ByRef oBuff() As Byte, ByRef oPos As Integer, Optional ByVal MaxLen As Integer = 0)
      Dim ByteLen As Integer

      If inVal Is Nothing Then
         ByteLen = 0
         PutVal(ByteLen, oBuff, oPos)
      Else
         ByteLen = inVal.Length
         If MaxLen > 0 Then
            If ByteLen > MaxLen Then
               ByteLen = MaxLen
            End If
         End If
         PutVal(ByteLen, oBuff, oPos)
         Array.Copy(inVal, 0, oBuff, oPos, ByteLen)
         oPos += ByteLen
      End If
   End Sub

   ''' <summary>
   ''' Always advances by exactly inLen. Bytes after a shorter string, or the whole field for
   ''' Nothing, keep whatever oBuff already held.
   ''' </summary>
   Private Sub PutValStrFixed(ByVal inVal As String, ByRef oBuff() As Byte, ByRef oPos As Integer, ByVal inLen As Integer)
      Dim tba(inLen - 1) As Byte
      Dim tlen As Integer
      If Not (inVal Is Nothing) Then
         tba = System.Text.Encoding.ASCII.GetBytes(inVal)
         If tba.Length < inLen Then
            tlen = tba.Length
         Else
            tlen = inLen
         End If
         Array.Copy(tba, 0, oBuff, oPos, tlen)
      End If
      oPos += inLen
   End Sub

#End Region

   ''' <summary>
   ''' Only the first 8 bytes are locked, as a token for the header. Waits indefinitely.
   ''' </summary>
   Private Function LockHdr() As Boolean
      'lock all bytes in hdr if offset 0 and length of hdr blocks
      Return LockArea(_HdrLockOffset, _HdrLockLen, _LockWaitInt, _HdrLockTimeOut)
   End Function

   Private Function LockDataRec(ByVal inRBA As Long) As Boolean
      Dim ErrMsg As String
      If inRBA < _FileDataOffset Then
         ErrMsg = "Data RBA (" & inRBA & ") < file data offset (" & _FileDataOffset & ")"
         Throw New Exception(ErrMsg)
      End If
      ' Only one data record can be locked at a time. 0 means none is held, which is unambiguous
      ' because RBAs below _FileDataOffset are rejected above.
      If _dataLockRBA <> 0 Then
         Throw New Exception("Data RBA " & _dataLockRBA & " is already locked.")
      End If

      ' Timeout 0 makes the deadline the current time, so in practice one busy lock gives up at
      ' once and returns False.
      LockDataRec = LockArea(inRBA, _dataLockLen, Me._LockWaitInt, 0)
      If LockDataRec Then
         _dataLockRBA = inRBA
      Else
         _dataLockRBA = 0
      End If
   End Function

   Private Sub UnlockHdr()
      UnlockArea(_HdrLockOffset, _HdrLockLen)
      _hdrLocked = False
   End Sub

   Private Sub UnlockDataRec()
      ' The RBA is cleared even when nothing was locked, so this can be called twice.
      If _dataLockRBA > 0 Then
         UnlockArea(_dataLockRBA, _dataLockLen)
      End If
      _dataLockRBA = 0
   End Sub

   Private Function LockArea(ByVal inOffset As Long, ByVal inLen As Integer, ByVal inInterval As Integer, ByVal inTimeOut As Integer) As Boolean
      Dim StartTime, EndTime As Date
      ' A timeout of -1 means wait forever, because Date.MaxValue is never passed.
      If inTimeOut = -1 Then
         EndTime = Date.MaxValue
      Else
         StartTime = Date.Now
         EndTime = StartTime.AddMilliseconds(inTimeOut)
      End If

      ' With ISAMShare.None no region is ever locked, and the lock always reports success.
      If _fileShare = ISAMShare.None Then
         'no need to lock
         LockArea = True
      Else

         ' Only a Win32 lock violation (33) is retried; any other IOException goes to the caller.
         ' The deadline is checked only after a failed try, and the wait between tries is
         ' inInterval milliseconds.
         Do Until 1 = 0 ' Loop until locked or timed out
            Try
               _fs.Lock(inOffset, inLen)
               LockArea = True
               'No exception, the dataarea is locked (including a network share)
               Exit Do
            Catch ex As System.IO.IOException When (ex.HResult And &HFFFF) = ERROR_LOCK_VIOLATION
               If Date.Compare(Date.Now, EndTime) > 0 Then
                  'its past the last end-time
                  LockArea = False
                  Exit Do
               End If
            End Try
            'Its not past the end time so we wait for the interval and continue to loop
            System.Threading.Thread.Sleep(inInterval)
         Loop

      End If

   End Function

   Private Sub UnlockArea(ByVal inOffset As Long, ByVal inLen As Integer)
      If _fileShare = ISAMShare.None Then
         Return
      End If

      ' Any unlock error, such as unlocking a region that is not locked, is ignored.
      Try
         _fs.Unlock(inOffset, inLen)

      Catch ex As Exception
      End Try

   End Sub

   Private Function CalcNodeHdrLen() As Integer
      'calculates the length of fixed fields of the NodeKey information. This
      'is used to compare length of new key block with current balance NodeHdr
      '   2 (_RecIDNodeKey.Length)           RecordID
      '   8                                + RBA (Position where node data begins)
      '   8                                + Dup Chain NextRBA
      Dim rtn As Integer
      rtn += _RecIDNodeKey.Length               'RecordID
      rtn += 8                                  'RBA
      rtn += 8                                  'Dup Chain NextRBA
      Return rtn
   End Function

   Private Function CalcNodeLen(ByVal IndexNum As Integer) As Integer
      Dim rtn As Integer
      'calculates the length of the NodeKey information at offset 0
      '   4                                  DataLen
      '   2 (_RecIDNodeKey.Length)         + RecordID
      '   4                                + Index number
      '   4                                + Byte length of Index data
      '   8                                + RBA

      'byte length of Index data
      '   ----------------------------------------------------
      '   4                                  datalen
      '   x                                + length of data values for key

      '   8                                + Dup Chain NextRBA
      '   8                                + Left RBA
      '   8                                + Right RBA
      '   8                                + Parent RBA
      '   1                                + Color (byte)

      rtn = 4                                         'datalen
      rtn += _RecIDNodeKey.Length                     'RecordID
      rtn += 4                                        'Index number
      rtn += 4                                        'Byte length of Index data
      rtn += 8                                        'RBA

      ' Key data plus a 4-byte length prefix. Without dups and encryption this is 22 + data + 4 +
      ' 25, rounded. For example, data 10 gives 61, rounded to 64.
      rtn += CalcNodeDataLen(IndexNum) + 4

      ' The dup-chain pointer is stored only for indexes that allow duplicate keys, so node size
      ' differs between indexes.
      If IndexDesc(IndexNum).AllowDupKey Then
         rtn += 8                                                                     'Dup Chain NextRBA
      End If

      rtn += 8                                                                        'Left RBA
      rtn += 8                                                                        'Right RBA
      rtn += 8                                                                        'Parent RBA
      rtn += 1                                                                        'Color (byte)

      If _HdrStc.Encr Then
         rtn += _encrAddl
      End If

      rtn = AdjustBuffSize(rtn)
      Return rtn

   End Function

   Private Function CalcNodeDataLen(ByVal IndexNum As Integer) As Integer
      Dim rtn As Integer
      Dim ta As String
      rtn = 0
      'returns the total length of fields in data to be added to index
      Dim ColNum As Integer
      For ix As Integer = 0 To UBound(IndexDesc(IndexNum).IndexFld, 1)
         ' Every key field carries one sort-order byte before its value. A type not listed here
         ' adds only that byte.
         rtn += 1 'for Sort order byte

         ColNum = IndexDesc(IndexNum).IndexFld(ix).ColNum
         ta = DataColDesc(ColNum).DataTypeName
         Select Case ta
            Case tnBoolean
               rtn += 1
            Case tnByte
               rtn += 1
            Case tnDateTime
               rtn += 8
            Case tnDecimal
               rtn += _decimalLen
            Case tnInt16, tnShort
               rtn += 2
            Case tnInt32, tnInteger
               rtn += 4
            Case tnInt64, tnLong
               rtn += 8
            ' Variable fields reserve a 4-byte length plus MaxLength, matching PutValStr and
            ' PutValBArr.
            Case tnString, tnByteArray
               rtn += 4
               rtn += DataColDesc(ColNum).MaxLength
            Case Else
         End Select
      Next

      Return rtn

   End Function

   Private Function CalcDataLockLen() As Integer
      '   2                                  RecordID (DL)

      Dim rtn As Integer
      rtn += 2                                  'RecordID
      ' 2 bytes rounded up, so each data record lock covers 8 bytes.
      rtn = AdjustBuffSize(rtn)
      Return rtn
   End Function

   Private Function CalcDataHdrLen() As Integer
      Dim rtn As Integer
      '   8                                + Record Lock time stamp
      rtn += 8                                   'Record Lock time stamp
      '   8                                + Data Rec Len
      rtn += 8                                  'Data Rec Len
      '   8 * (# of key fields)            + First index node RBA per key
      rtn += 8 * ArrLength(IndexDesc)           'First index node RBA per key
      '   1                                  Delete Flag
      rtn += 1                                  'delete flag
      ' For example, with 2 indexes: 8 + 8 + 16 + 1 = 33, rounded to 40.
      rtn = AdjustBuffSize(rtn)
      Return rtn
   End Function

   Private Function CalcDataDataLen() As Integer
      ' Calculate the byte length needed for the data being added to the file.
      ' This method assumes a fixed location for the datafield items in the data
      ' buffer. It only handles strings, shorts, ints, longs, bytearrays, booleans,
      ' bytes, DateTime, and Decimal
      Dim rtn As Integer
      Dim tstr As String

      For ix As Integer = 0 To UBound(DataColDesc, 1)
         ' One extra byte per column precedes its value.
         rtn += 1
         tstr = DataColDesc(ix).DataTypeName
         Select Case tstr
            Case tnDecimal
               rtn += _decimalLen
            Case tnInt16, tnShort
               rtn += 2
            Case tnInt32, tnInteger
               rtn += 4
            Case tnInt64, tnLong
               rtn += 8
            Case tnDateTime
               rtn += 8
            Case tnBoolean
               rtn += 1
            Case tnByte
               rtn += 1
            Case tnString, tnByteArray
               rtn += 4
               rtn += DataColDesc(ix).MaxLength
            Case Else
                  ' Any type not listed stops the size calculation, so the record layout is never
                  ' guessed.
                  Throw New Exception("CalcDataDataLen, unsupported data type:" & tstr)
            End Select

      Next

      ' Encrypted files reserve 32 more bytes per record and per index node.
      If _HdrStc.Encr Then
         rtn += _encrAddl
      End If

      rtn = AdjustBuffSize(rtn)

      Return rtn

   End Function

   Private Function CalcRRNNodeLen() As Integer
      Dim rtn As Integer
      '2 (_RecIDNodeRRN.Length)           RecordID
      '8                                + Left RBA
      '8                                + Right RBA
      '8                                + Parent RBA
      '8                                + first RRN in Segment
      '4                                + Segment Color
      '8 * _HdrStc.RRNSegSize)            8 bytes per rrn
      rtn += _RecIDNodeRRN.Length            'RecordID
      rtn += 8                               'Left RBA
      rtn += 8                               'Right RBA
      rtn += 8                               'Parent RBA
      ' First RRN in the segment, then 4 bytes of segment color.
      rtn += 8
      rtn += 4
      ' For example, with RRNSegSize 100: 2 + 32 + 4 + 800 = 838, rounded to 840.
      rtn += 8 * _HdrStc.RRNSegSize
      rtn = AdjustBuffSize(rtn)
      Return rtn
   End Function

   ''' <summary>
   ''' Rounds up to a multiple of 8. For example, 19 becomes 24, 16 stays 16, and 0 stays 0.
   ''' </summary>
   Private Shared Function AdjustBuffSize(ByVal inLen As Integer) As Integer
      'Rounds the value up to 8 byte boundaries
      Dim Fill As Integer             'if length is not n*8, what do we add
      AdjustBuffSize = CInt(Microsoft.VisualBasic.Fix(inLen / 8) * 8)
      Fill = (inLen Mod 8)
      If Fill > 0 Then
         AdjustBuffSize += 8
      End If
   End Function

#Region " CalcHdrStcLen "
   Private Function CalcHdrStcLen() As Long
      Dim res As Integer

      '4bytes                             FileLen
      '1byte                            + lock size - not implemented (always index)
      '36Bytes                          + Spare Bytes
      '28Bytes                          + Spare Bytes

      ' Variable length portion of header
      '?                                + Index Items
      '?                                + Data column items
      '  4*( _HdrStc.IndexCount)        + Starting Position (RBA) of each index
      '4                                   RRN segment size
      '4                                   MaxRecSize

      '  4 + _HdrStc.TableName.Length       TableName length + where name is
      '1                                   Data was encrypted
      '  4 + _HdrStc.AppRelease.Length      Application Release length + where string is

      res += 4                           'Physical length of file
      res += 1                           'Index Locker
      res += 64                          'Spare bytes, 36 + 28
      res += CalcIndexDescLen()          'Length of all of the index descriptors
      res += CalcDataColDescLen()        'Length of all of the column descriptors
      res += 4 * ArrLength(IndexDesc)    'Size of Index Starting location array (RBA of each index)
      res += 4                           'Length of RRN Segments
      res += 4                           'Length of Max record size
      ' String Length counts characters. ASCII encoding writes one byte per character, with
      ' non-ASCII characters becoming '?', so this matches the bytes written.
      res += (4 + _HdrStc.TableName.Length)          '4 + X Table Name length and string
      res += 1                           'Flag to show data encrypted or not
      res += 4 + _HdrStc.AppRelease.Length           '4 + X Application Release string

      res = AdjustBuffSize(res)
      Return res

   End Function
#End Region

   Private Function CalcIndexDescLen() As Integer
      Dim rtn As Integer

      rtn += 4                            '# of indexes

      For ix As Integer = 0 To ArrUBound(IndexDesc)
         rtn += 4 + IndexDesc(ix).Name.Length          '4 + X Name length and string
         rtn += 1                         'Allow Dups
         rtn += 4                         '# of column items used to build index
         For jx As Integer = 0 To UBound(IndexDesc(ix).IndexFld, 1)
            rtn += 4                      'length of next block
            rtn += IndexDesc(ix).IndexFld(jx).ColumnName.Length    'Column name string
            rtn += 4                      'Index fld sort order
            rtn += 1                      'allow NULLS flag
         Next
      Next

      Return rtn
   End Function

   Private Function CalcDataColDescLen() As Integer
      Dim rtn As Integer

      rtn += 4                            '# of columns
      'foreach column (x)
      '      1                               AllowNull flag
      '      4 + X Caption.Length            + Length of field caption and string
      '      4 + X ColumnName.Length         + Length of Column Name and string
      '      4 + X DataTypeName.Length       + Length of column type and string
      '      4 + X DefaultValue.Length       + Length of Column Default Value and string
      '      4

      For ix As Integer = 0 To UBound(DataColDesc, 1)
         rtn += 1                         'AllowNULLs
         ' Each column costs 21 bytes plus its four string lengths.
         rtn += 4
         rtn += DataColDesc(ix).Caption.Length
         rtn += 4
         rtn += DataColDesc(ix).ColumnName.Length
         rtn += 4
         rtn += DataColDesc(ix).DataTypeName.Length
         rtn += 4
         rtn += DataColDesc(ix).DefaultValue.Length
         rtn += 4

      Next

      Return rtn
   End Function

   Private Function CalcHdrDynLen() As Long
      Dim res As Integer

      'No need to match order in file
      '4bytes                             File Version
      '8 bytes * All index               FileStaticHdrVersion per index)
      '8 bytes * All index               Hdr (pointer to first page for each index)
      '8 bytes * All index               NodeHdrVersion (last updated) per index)
      '8bytes                             LastRRN (last update)
      '8bytes                             First Deleted Record Number
      '8bytes                             RRNKeyDel where key points to deleted row, such as RRN to delete
      '8bytes                             RRN Segment Root
      '8bytes                             Reusable File Records
      '8bytes                             Reusable File Blocks
      '8bytes                             Reusable Data Records
      '8bytes                             Reusable Data Blocks

      res += 4
      ' Three 8-byte values per index. For example, with 2 indexes: 4 + 48 + 64 = 116, rounded to
      ' 120.
      res += 8 * ArrLength(IndexDesc)
      res += 8 * ArrLength(IndexDesc)
      res += 8 * ArrLength(IndexDesc)
      res += 8
      res += 8
      res += 8
      res += 8
      res += 8
      res += 8
      res += 8
      res += 8

      res = AdjustBuffSize(res)
      Return res

   End Function

#Region " NodeRec Methods "
   'NodeRecs are used to keep the nodes in sorted order so that
   'an efficient binary search method can be used to locate
   'the value in the data file

   Private Function ReadRRNNode(ByVal inRBA As Long) As RRNNodeRec

      Dim i As Integer
      Dim buff(_rrnNodeLen - 1) As Byte
      Dim tpos As Integer
      Dim bytesread As Integer
      Dim ErrMsg As String
      ReadRRNNode = New RRNNodeRec
      'seek node data, read it and put it into a node record
      _fs.Seek(inRBA, System.IO.SeekOrigin.Begin)

      ' The whole padded node must be read. A short read, a record ID other than NR, or a
      ' conversion error all end as one Exception carrying the message.
      bytesread = _fs.Read(buff, 0, buff.Length)
      If bytesread <> buff.Length Then
         ErrMsg = "Read RRNNode error: Too short (" & bytesread & ")"
         GoTo PrepExit
      End If
      tpos = 0

      Dim tstr As String = System.Text.Encoding.ASCII.GetString(buff, 0, 2)
      If tstr <> _RecIDNodeRRN Then
         ErrMsg = "Read RRNNode, Record ID not NR(" & tstr & ")."
         GoTo PrepExit
      End If
      tpos += 2
      Try
         ' Field order must match WriteRRNNode and the layout counted in CalcRRNNodeLen.
         GetVal(buff, tpos, ReadRRNNode.LeftRBA)
         GetVal(buff, tpos, ReadRRNNode.RightRBA)
         GetVal(buff, tpos, ReadRRNNode.ParentRBA)
         GetVal(buff, tpos, ReadRRNNode.FirstRRN)
         GetVal(buff, tpos, ReadRRNNode.Color)
      Catch ex As Exception
         ErrMsg = ex.Message
         GoTo PrepExit
      End Try

      ' The slot count comes from the header's RRNSegSize, not from the bytes read.
      ReDim ReadRRNNode.RRN(_HdrStc.RRNSegSize - 1)
      For i = 0 To UBound(ReadRRNNode.RRN)
         Try
            GetVal(buff, tpos, ReadRRNNode.RRN(i))
         Catch ex As Exception
            ErrMsg = ex.Message
            GoTo PrepExit
         End Try
      Next
PrepExit:
      If ErrMsg <> "" Then
         Throw New Exception(ErrMsg)
      End If
   End Function

   Private Sub WriteRRNNode(ByVal inRBA As Long, ByVal inVal As RRNNodeRec)
      Dim ti As Integer
      ' The buffer is the full padded node length, so the padding after the last RRN is written as
      ' zeros. inVal.RRN must not hold more than RRNSegSize entries or the buffer overflows.
      Dim tbuff(_rrnNodeLen - 1) As Byte
      Dim tpos As Integer
      tpos = 0
      PutValStrFixed(_RecIDNodeRRN, tbuff, tpos, _RecIDNodeRRN.Length)
      PutVal(inVal.LeftRBA, tbuff, tpos)
      PutVal(inVal.RightRBA, tbuff, tpos)
      PutVal(inVal.ParentRBA, tbuff, tpos)
      PutVal(inVal.FirstRRN, tbuff, tpos)
      PutVal(inVal.Color, tbuff, tpos)
      For ti = 0 To UBound(inVal.RRN)
         PutVal(inVal.RRN(ti), tbuff, tpos)
      Next

      _fs.Seek(inRBA, System.IO.SeekOrigin.Begin)
      _fs.Write(tbuff, 0, tbuff.Length)
      ' Flushed right away so other users sharing the file see the node.
      _fs.Flush()
   End Sub

   Private Function AddRRNSeg() As RRNSegNode
      Dim NewNode As RRNNodeRec
      Dim i As Integer
      Dim NewRBA As Long
      Dim tParRBA As Long = -1
      Dim tn As RRNSegNode
      Dim newnoderec As RRNSegNode
      tn = _rrnSegRoot
      ' Segments are always appended in rising RRN order, so the last one is the rightmost node.
      ' Walking Right links until Nothing or a sentinel finds the parent; -1 means the tree is
      ' empty.
      Do Until tn Is Nothing
         If tn.Sentinial Then   'This is an additional (unneeded Null Node)
            Exit Do
         End If
         tParRBA = tn.RBA
         tn = tn.Right
      Loop

      'Initialize node record values for the new segment
      With NewNode
         ' A new segment starts right after the last covered RRN. For example, with RRNSegLast 100
         ' and size 50 it covers 101..150.
         .FirstRRN = _HdrDyn.RRNSegLast + 1
         .LeftRBA = -1
         .RightRBA = -1
         .ParentRBA = tParRBA
         ReDim .RRN(_HdrStc.RRNSegSize - 1)

         For i = 0 To UBound(.RRN)
            ' -1 marks an RRN with no data record yet; GetRRNSegRBA hands it back unchanged.
            .RRN(i) = -1
         Next

         ' New nodes start red. TDRRN prints _black as Black, and the root is forced to _black.
         .Color = _red
      End With

      'the new node goes at the end of the file
      NewRBA = _fs.Length

      ' The node is appended at the current end of the file, so its RBA is the file length before
      ' the write.
      WriteRRNNode(NewRBA, NewNode)

      'create the new segment node
      newnoderec = New RRNSegNode(Me, NewRBA, tParRBA)

      'update the last RRN covered by the segments
      _HdrDyn.RRNSegLast = NewNode.FirstRRN + _HdrStc.RRNSegSize - 1

      Try
         ' An empty tree makes the new segment the black root. SetRRNRoot also records its RBA in
         ' the dynamic header.
         If tParRBA = -1 Then
            SetRRNRoot(newnoderec)
            _rrnSegRoot.Color = _black
            Return newnoderec
         End If

         'Handle a new additional node
         tn = _rrnSegRoot
         Do Until tn.Right Is Nothing
            tn = tn.Right
         Loop
         ' The new node hangs off the rightmost node, then the red-black rules are restored from
         ' it.
         tn.Right = newnoderec
         InsertCase1RRN(newnoderec)

      Catch ex As Exception
         Throw New Exception(ex.Message)
      End Try
      Return newnoderec
   End Function

   Private Sub SetRRNRoot(ByVal inNode As RRNSegNode)
      ' _HdrDyn.RRNRootRBA must always track the in-memory root; -1 stands for an empty tree and
      ' is what PutRRNSegRBA tests.
      _rrnSegRoot = inNode
      If _rrnSegRoot IsNot Nothing Then
         _HdrDyn.RRNRootRBA = inNode.RBA
      Else
         _HdrDyn.RRNRootRBA = -1
      End If
   End Sub
   Private Sub PutRRNSegRBA(ByVal RRN As Long, ByVal RBA As Long)
      Dim tn As RRNSegNode
      Dim i As Integer
      Dim ta(_HdrStc.RRNSegSize - 1) As Long
      ' RRN must already be in 1..LastRRN, so LastRRN has to be raised before a new record's
      ' position is stored here.
      If (RRN < 1) Or (RRN > _HdrDyn.LastRRN) Then
         Throw New Exception("Requested RRN is not in file (1-" & _HdrDyn.LastRRN & ").")
      End If

      If _HdrDyn.RRNRootRBA = -1 Then
         'this is the first node - set it up
         tn = AddRRNSeg()
      End If

      tn = FindRRNSeg(_rrnSegRoot, RRN)
      If tn Is Nothing Then
         'this is a new segment
         tn = AddRRNSeg()
      End If

      ta = tn.RRN
      ' Slot inside the segment. For example, with FirstRRN 101 and RRN 120, the slot is 19.
      i = CInt(RRN - tn.FirstRRN)
      ta(i) = RBA

      tn.RRN = ta  'RRN segment has been updated
   End Sub
   Private Function GetRRNSegRBA(ByVal inRRN As Long) As Long
      Dim tn As RRNSegNode
      If (inRRN < 1) Or (inRRN > _HdrDyn.LastRRN) Then
         Throw New Exception("Requested RRN not in file (1-" & _HdrDyn.LastRRN & ").")
      End If

      tn = FindRRNSeg(_rrnSegRoot, inRRN)
      If tn Is Nothing Then
         ' -1 means no segment covers this RRN. A covered but unassigned RRN also yields -1 from
         ' its slot.
         Return (-1)
      End If

      Return (tn.RRN(CInt(inRRN - tn.FirstRRN)))
   End Function

   ''' <summary>
   ''' Binary search over segment ranges [FirstRRN, FirstRRN + RRNSegSize - 1]. It returns Nothing
   ''' when no segment covers inRRN, and recursion depth equals the tree height.
   ''' </summary>
   Private Function FindRRNSeg(ByVal inNode As RRNSegNode, ByVal inRRN As Long) As RRNSegNode

      Dim ta(_HdrStc.RRNSegSize - 1) As Long

      If inNode Is Nothing Then
         FindRRNSeg = Nothing
      ElseIf inRRN < inNode.FirstRRN Then
         FindRRNSeg = FindRRNSeg(inNode.Left, inRRN)
      ElseIf inRRN > inNode.FirstRRN + _HdrStc.RRNSegSize - 1 Then
         FindRRNSeg = FindRRNSeg(inNode.Right, inRRN)
      Else
         FindRRNSeg = inNode
      End If
   End Function

#End Region

#End Region

   ''' <summary>
   ''' Returns Nothing for an empty tree. Otherwise it gives one line per segment in RRN order.
   ''' </summary>
   Public Function TravDmpRRN() As String()
      If Not _isOpen Then
         Throw New Exception("File is not open.")
      End If
      _rtnStr = Nothing
      TDRRN(_rrnSegRoot)
      Return _rtnStr
   End Function

   Private Sub TDRRN(ByVal n As RRNSegNode)
      Dim tColor As String
      Dim tLeft As String
      Dim tParent As String
      Dim tRight As String

      If n Is Nothing Then
         Exit Sub
      End If

      If n.Left IsNot Nothing Then
         TDRRN(n.Left)
      End If

      If _rtnStr Is Nothing Then
         ReDim _rtnStr(0)
      Else
         ' The array grows by one slot per node as it is visited in order.
         ReDim Preserve _rtnStr(_rtnStr.Length)
      End If

      If n.Left IsNot Nothing Then
         tLeft = CStr(n.Left.RBA)
      End If
      If n.Right IsNot Nothing Then
         tRight = CStr(n.Right.RBA)
      End If
      If n.Parent IsNot Nothing Then
         tParent = CStr(n.Parent.RBA)
      End If
      If n.Color = _black Then
         tColor = "Black"
      Else
         tColor = "Red"
      End If

      _rtnStr(UBound(_rtnStr, 1)) = CStr(n.RBA) & " L=" & tLeft & ",R=" & tRight & ",P=" & tParent & ", " & tColor

      If n.Right IsNot Nothing Then
         TDRRN(n.Right)
      End If
   End Sub

End Class
