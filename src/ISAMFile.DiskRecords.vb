Option Explicit On

Imports System.IO
Imports System.Text

Partial Public Class ISAMFile
#Region "File Layout:Partial, HdrStc, HdrDyn, IndexDesc, DataDesc, DataType"
    'following are to be set in ISAMFile
    'Header Record that is stored at start of each database
    'Part 1 of the header is never changed after crearte
#End Region
    'Part 2 changes and is what is to be wrote out at time of index maint.
#Region "Node File Functions"
    '****************************************************************************************************************
    '**              Node File Read/Write Functions
    '****************************************************************************************************************
    'Indexes live in files that have "nodes" in them. They are self referincial irrespective
    'of where they live in the file as they have their seek position stored in the HdrDyn.Root
    'The NodeAvail is a doubly linked list containing seek positions
    'The NodeKey is a red/black binary tree of RBAs of Data records

    'MOVED TO PUBLIC CLASS
#End Region
#Region "User Functions, LastRRN, Refresh, MoveRec, GetRecByRRN, GetRec, Add, CurRec, Update, Delete, Find, Open, FileCreate"

#End Region
#Region "HdrStc and HdrDyn Functions"
    '****************************************************************************************************************
    '**              HdrStc, HdrDyn Read/Write Functions
    '****************************************************************************************************************
    Private Function ReadHdrDyn() As String


        Dim LclLen As Integer
        Dim BytesRead As Integer

        Dim VarBuff() As Byte

        Try

            ResetBuff()

            'See if past Other Header info
            If _fs.Length < _HdrDynOffset + 4 Then Return "File is too short."
            _fs.Seek(_HdrDynOffset, SeekOrigin.Begin)

            'Read the dynamic part of the header
            ReDim VarBuff(3)                                                                                                   'Initialy Read Only Buff Len
            BytesRead = _fs.Read(VarBuff, 0, VarBuff.Length)                                                                'Read as much as we can
            If BytesRead <> VarBuff.Length Then Return "File is too short."                                                    'Is buff to short?

            'Get info from start of header
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.HdrDynLen)                                                                      'Get len from 1st part of buff 
            Catch ex As Exception
                Return "HeaderLen error:" & ex.Message
            End Try

            ReDim VarBuff(_HdrDyn.HdrDynLen - 1)                                                                               'Re Dimension buff to true len
            ' The 4-byte length was read on its own first. The header is then reread from its
            ' start at its stored length, so field positions count from the start of the header.
            _fs.Seek(_HdrDynOffset, SeekOrigin.Begin)                                                                          'Back to start of Dyn Hdr
            BytesRead = _fs.Read(VarBuff, 0, VarBuff.Length)                                                                'Reread the header
            If BytesRead <> VarBuff.Length Then Return "File is too short."                                                    'Is buff to short?

            ' This skips the 4-byte HdrDynLen that was already read.
            LclLen = 4                                                                                                         'Start looking here

            'Length was the only thing read, If index is not defined then skip out
            If IndexDesc Is Nothing Then

                ' With no index descriptions, the per-index arrays are cleared and no per-index
                ' values are read from the header.
                _HdrDyn.FNodeAvail = Nothing
                _HdrDyn.LNodeAvail = Nothing
                _HdrDyn.RootRBA = Nothing

            Else 'IndexDesc is defined

                ReDim _HdrDyn.FNodeAvail(UBound(IndexDesc))
                ReDim _HdrDyn.LNodeAvail(UBound(IndexDesc))
                ReDim _HdrDyn.RootRBA(UBound(IndexDesc))

                ' There are three values per index, in the same order WriteHdrDyn writes them:
                ' FNodeAvail, LNodeAvail, RootRBA.
                For Idx As Integer = 0 To UBound(IndexDesc)
                    Try
                        GetVal(VarBuff, LclLen, _HdrDyn.FNodeAvail(Idx))                                                                    'Get this from buff,
                    Catch ex As Exception
                        Return "FKeyAvail (" & Idx & ") error:" & ex.Message
                    End Try
                    Try
                        GetVal(VarBuff, LclLen, _HdrDyn.LNodeAvail(Idx))                                                                    'Get this from buff,
                    Catch ex As Exception
                        Return "LKeyAvail (" & Idx & ") error:" & ex.Message
                    End Try
                    Try
                        GetVal(VarBuff, LclLen, _HdrDyn.RootRBA(Idx))                                                                    'Get this from buff,
                    Catch ex As Exception
                        Return "RootRBA (" & Idx & ") error:" & ex.Message
                    End Try
                Next Idx
            End If

            ' The fields from here on must stay in the order WriteHdrDyn writes them. A change on
            ' one side only would shift every later value.
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.FData)                                                                         'Get this from buff,
            Catch ex As Exception
                Return "FKeyAvail error:" & ex.Message
            End Try
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.LData)                                                                         'Get this from buff,
            Catch ex As Exception
                Return "LKeyAvail error:" & ex.Message
            End Try
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.FDataAvail)                                                                    'Get this from buff,
            Catch ex As Exception
                Return "FKeyAvail error:" & ex.Message
            End Try
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.LDataAvail)                                                                    'Get this from buff,
            Catch ex As Exception
                Return "LKeyAvail error:" & ex.Message
            End Try
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.NumRecs)                                                                       'Get this from buff,
            Catch ex As Exception
                Return "NumNodes error:" & ex.Message
            End Try

            Try
                GetVal(VarBuff, LclLen, _HdrDyn.LastRRN)                                                                         'Get this from buff,
            Catch ex As Exception
                Return "NextRRN error:" & ex.Message
            End Try
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.RRNRootRBA)                                                                        'Get this from buff,
            Catch ex As Exception
                Return "RRNRoot error:" & ex.Message
            End Try
            Try
                GetVal(VarBuff, LclLen, _HdrDyn.RRNSegLast)                                                                     'Get this from buff,
            Catch ex As Exception
                Return "RRNSegLast error:" & ex.Message
            End Try

            ResetWorkVars()

        Catch ex As Exception
            Return "Error reading Dynamic Header:" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' This builds the static header in a buffer of HdrStcLen bytes and writes it at file offset 8.
    ''' It returns an error message, or Nothing when the write succeeded.
    ''' </summary>
    Private Function WriteHdrStc() As String  'String return is the output message

        Dim LclPos As Integer

        Try

            'Length of the entire header
            Dim VarBuff() As Byte
            ' The buffer is exactly HdrStcLen bytes, and every value below must fit in it.
            ReDim VarBuff(_HdrStc.HdrStcLen - 1)                              'Make buff large enough
            PutVal(_HdrStc.HdrStcLen, VarBuff, LclPos)                        'Header length
            PutVal(_HdrStc.Encr, VarBuff, LclPos)                             'Encryption mode
            ' The IV and the key are each stored as their padded ASCII bytes, passed through
            ' XlateBytes over the first 32 bytes.
            Dim AESByteArr() As Byte = ASCIIEncoding.ASCII.GetBytes(BlankPad(_HdrStc.AESIV, 32)) 'Convert to byte and pad
            XlateBytes(AESByteArr, 0, 32)
            Array.Copy(AESByteArr, 0, VarBuff, LclPos, AESByteArr.Length)     'Add to the buffer
            LclPos += AESByteArr.Length                                       'Move the the current position
            AESByteArr = ASCIIEncoding.ASCII.GetBytes(BlankPad(_HdrStc.AESKey, 32)) 'Convert to byte and pad
            XlateBytes(AESByteArr, 0, 32)
            Array.Copy(AESByteArr, 0, VarBuff, LclPos, AESByteArr.Length)     'Add to the buffer
            LclPos += AESByteArr.Length                                       'Move the the current position

            DataColDescToBuff(VarBuff, LclPos)                                'Add the Column Buffer
            IndexDescToBuff(VarBuff, LclPos)                                  'Add the index Buffer

            ' One node length is written per index, after the index descriptions.
            For Idx As Integer = 0 To ArrUBound(IndexDesc)
                PutVal(_HdrStc.NodeDataLen(Idx), VarBuff, LclPos)                 'Length of nodes
            Next Idx
            PutVal(_HdrStc.DataDataLen, VarBuff, LclPos)                      'Length of data
            PutVal(_HdrStc.RRNSegSize, VarBuff, LclPos)                       'Length of RRN root segment
            PutValStr(_HdrStc.TableName, VarBuff, LclPos, 0)                  'Table name
            PutVal(_HdrStc.MaxLenErr, VarBuff, LclPos)                        'MaxLen Error
            PutValStr(_HdrStc.AppRelease, VarBuff, LclPos, 0)                 'The program version that built the table

            ' Nothing is written when the filled length disagrees with HdrStcLen, so the header on
            ' disk stays as it was.
            If AdjustBuffSize(LclPos) <> _HdrStc.HdrStcLen Then Return "Static Header write length invalid (" & CStr(LclPos) & "/" & CStr(_HdrStc.HdrStcLen) & ")"

            ' Bytes 0 to 7 of the file are not part of this header and are left untouched.
            _fs.Seek(_HdrStcOff, SeekOrigin.Begin)                                     'This goes after the first 8 bytes of the file
            _fs.Write(VarBuff, 0, VarBuff.Length)                             'Rewrite the header
            _fs.Flush()                                                       'Write to disk

        Catch ex As Exception
            Return "Error writing Static Header:" & ex.Message
        End Try
    End Function
    ''' <summary>
    ''' This mirrors ReadHdrDyn field for field. It returns an error message, or Nothing on success.
    ''' </summary>
    Private Function WriteHdrDyn() As String
        Dim LclLen As Integer

        Try
            Dim VarBuff() As Byte
            ' The buffer is exactly HdrDynLen bytes, the same length ReadHdrDyn rereads.
            ReDim VarBuff(_HdrDyn.HdrDynLen - 1)
            PutVal(_HdrDyn.HdrDynLen, VarBuff, LclLen)

            For Idx As Integer = 0 To ArrUBound(IndexDesc)
                PutVal(_HdrDyn.FNodeAvail(Idx), VarBuff, LclLen)
                PutVal(_HdrDyn.LNodeAvail(Idx), VarBuff, LclLen)
                PutVal(_HdrDyn.RootRBA(Idx), VarBuff, LclLen)
            Next Idx
            PutVal(_HdrDyn.FData, VarBuff, LclLen)
            PutVal(_HdrDyn.LData, VarBuff, LclLen)
            PutVal(_HdrDyn.FDataAvail, VarBuff, LclLen)
            PutVal(_HdrDyn.LDataAvail, VarBuff, LclLen)
            PutVal(_HdrDyn.NumRecs, VarBuff, LclLen)
            PutVal(_HdrDyn.LastRRN, VarBuff, LclLen)
            PutVal(_HdrDyn.RRNRootRBA, VarBuff, LclLen)
            PutVal(_HdrDyn.RRNSegLast, VarBuff, LclLen)

            ' This is the same guard as for the static header: a size mismatch returns before
            ' anything is written.
            If AdjustBuffSize(LclLen) <> _HdrDyn.HdrDynLen Then
                Return "Header write length invalid (" & CStr(LclLen) & "/" & CStr(_HdrDyn.HdrDynLen) & ")"
            End If

            _fs.Seek(_HdrDynOffset, SeekOrigin.Begin)                             'Back to start of Dyn Hdr
            _fs.Write(VarBuff, 0, VarBuff.Length)
            _fs.Flush()

        Catch ex As Exception
            Return "Error writing Dynamic Header:" & ex.Message
        End Try
    End Function
#End Region
#Region "Node Read/Write Routines"
    ''' <summary>
    ''' This reads only the avail-list header of a node slot: the 2-byte "NA" ID, then PrevRBA and
    ''' NextRBA. It throws on a short read, a wrong ID or a value that cannot be parsed.
    ''' </summary>
    Private Function ReadNodeAvail(ByVal inRBA As Int64) As NodeAvailRec
        Dim ErrMsg As String                    'What to return on error
        Dim LclPos As Integer

        Dim NodeHdrBuff(_nodeHdrLen - 1) As Byte        'Buffer to put into
        Dim BytesRead As Integer                        'What was returned

        Dim RetRec As New NodeAvailRec                  'The record to return

        ' inRBA is the start of a node slot, and the avail header occupies its first _nodeHdrLen
        ' bytes.
        _fs.Seek(inRBA, SeekOrigin.Begin)
        BytesRead = _fs.Read(NodeHdrBuff, 0, NodeHdrBuff.Length)
        If BytesRead <> _nodeHdrLen Then
            ErrMsg = "ReadNodeHdr, to small:" & CStr(BytesRead)
        Else                                                                        'Got enough bytes
            RetRec.RcdID = ASCIIEncoding.ASCII.GetString(NodeHdrBuff, 0, 2)            'Get the Record ID
            LclPos += 2                                                             'Move Position in buffer
            If RetRec.RcdID <> _RecIDNodeAvail Then
                ErrMsg = "ReadNodeHdr, Record ID not valid: " & RetRec.RcdID
            Else
                Try
                    GetVal(NodeHdrBuff, LclPos, RetRec.PrevRBA)                         'Get the previous avail record
                Catch ex As Exception
                    ErrMsg = "ReadNodeHdr, " & ex.Message
                    ' Once PrevRBA fails, NextRBA is not read.
                    GoTo OutErr
                End Try
                Try                                                                 'Get the next avail record
                    GetVal(NodeHdrBuff, LclPos, RetRec.NextRBA)
                Catch ex As Exception
                    ErrMsg = "ReadNodeHdr, " & ex.Message
                End Try
            End If
        End If
OutErr:
        ' An unset ErrMsg is Nothing, which VB compares equal to "", so a clean read falls through
        ' to the return.
        If ErrMsg <> "" Then Throw New Exception(ErrMsg)
        Return RetRec
    End Function

    ''' <summary>
    ''' Only _nodeHdrLen bytes are written. The rest of the node slot keeps its old content.
    ''' </summary>
    Private Sub WriteNodeAvail(ByVal inRBA As Int64, ByVal inRec As NodeAvailRec)

        Dim NodeHdrBuff(_nodeHdrLen - 1) As Byte                                'Existing node header
        Dim IDByArr() As Byte = ASCIIEncoding.ASCII.GetBytes(_RecIDNodeAvail)   'The Record ID in bytes
        Dim LclPos As Integer                                                   'The position in the buffer

        Array.Copy(IDByArr, 0, NodeHdrBuff, LclPos, IDByArr.Length)             'Add Record ID to buffer
        LclPos += IDByArr.Length
        PutVal(inRec.PrevRBA, NodeHdrBuff, LclPos)                              'Add previous RBA
        PutVal(inRec.NextRBA, NodeHdrBuff, LclPos)                              'Add next RBA

        _fs.Seek(inRBA, SeekOrigin.Begin)                                       'Point to the record
        _fs.Write(NodeHdrBuff, 0, NodeHdrBuff.Length)
        _fs.Flush()                                                             'Write to disk

    End Sub


#End Region
#Region "Index Node, Get, Put, Delete"

    ''' <summary>
    ''' This loads the node at inRBA into slot (IndexNum, inPos) of _NodeBuff, marked Active and not
    ''' Update. It throws on a short read, a wrong ID or index number, or a parse failure.
    ''' </summary>
    Private Sub ReadNode(ByVal inRBA As Int64, ByVal IndexNum As Integer, ByVal inPos As Integer)
        Dim LclRet As Integer               'Return from function
        Dim LclPos As Integer               'Position in the buffer
        Dim LclIdxNum As Integer            'Index number from file

        'The max node buffer lenght is the length of the node that was set in the description
        Dim NodeBuff(_HdrStc.NodeLen(IndexNum) - 1) As Byte     'Buffer to put into

        'Read in the node
        _fs.Seek(inRBA, SeekOrigin.Begin)                                       'Point to the required record
        LclRet = _fs.Read(NodeBuff, 0, NodeBuff.Length)                         'Read it in
        If LclRet <> _HdrStc.NodeLen(IndexNum) Then Throw New Exception("Error Reading in Node:Too short.")

        ' The whole node, including the NK ID, is decrypted before parsing, so the ID and index
        ' checks below run on plain bytes.
        If _HdrStc.Encr Then NodeBuff = DecrRec(NodeBuff)

        'Parse the buffer into local variables
        Try
            'Create a new buffer record
            _NodeBuff(IndexNum, inPos) = New NodeBuffRec()
            ' The slot is replaced by a new record before parsing, so nothing from the node that
            ' was there before is kept.
            _NodeBuff(IndexNum, inPos).Active = True

            'Fill the buffer area
            LclPos = 0  'Init the position to the start
            Dim RecId As String                                             'Rec ID from buffer
            GetValStrFixed(NodeBuff, LclPos, RecId, _RecIDNodeKey.Length)
            If RecId <> _RecIDNodeKey Then Throw New Exception("Error Reading in Node:RecID not NK(" & RecId & ")")

            GetValStrFixed(NodeBuff, LclPos, LclIdxNum, 4)                  'Index number
            ' This stops a link from leading into another index's tree. WriteNode writes this
            ' 4-character number through ZeroFill.
            If LclIdxNum <> IndexNum Then Throw New Exception("Error Reading in Node:Index number read (" & LclIdxNum & ") not " & CStr(IndexNum))

            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).Color)          'Color
            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).DataRBA)        'DataLink
            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).KeyBuff)        'Data in buffer
            ' This is the same branch as in WriteNode. Without dup keys the field is absent on
            ' disk, and -1 is set in memory instead.
            If IndexDesc(IndexNum).AllowDupKey Then
                GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).KeyLineNum) 'Record number of dup keys
            Else
                _NodeBuff(IndexNum, inPos).KeyLineNum = -1                      'Not used if dup not active
            End If

            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).LeftRBA)     'Left Pointer
            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).ParentRBA)   'Parent Pointer
            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).RightRBA)    'Right Pointer
            GetVal(NodeBuff, LclPos, _NodeBuff(IndexNum, inPos).Sentinial)   'Sential

        Catch ex As Exception
            Throw New Exception("Error Reading in Node:" & ex.Message)
        End Try

        'Save other variables
        _NodeBuff(IndexNum, inPos).KeyRBA = inRBA
        ' A freshly read node matches disk, so it needs no write until changed.
        _NodeBuff(IndexNum, inPos).Update = False

    End Sub
    ''' <summary>
    ''' The layout built here must match ReadNode field for field: NK, index number, Color, DataRBA,
    ''' KeyBuff, optional KeyLineNum, Left, Parent, Right, Sentinial.
    ''' </summary>
    Private Sub WriteNode(ByRef inNB As NodeBuffRec, ByVal IndexNum As Integer)

        Dim NodeBuff(_HdrStc.NodeLen(IndexNum) - 1) As Byte   'Where we will put it

        Dim LclPos As Integer           'Position in the buffer

        Try

            PutValStrFixed(_RecIDNodeKey, NodeBuff, LclPos, _RecIDNodeKey.Length)
            PutValStrFixed(ZeroFill(IndexNum, 4), NodeBuff, LclPos, 4)          'Index number
            PutVal(inNB.Color, NodeBuff, LclPos)                                'Color
            PutVal(inNB.DataRBA, NodeBuff, LclPos)                              'Equal pointer for dup keys or live data
            PutValBArr(inNB.KeyBuff, NodeBuff, LclPos, 0)                       'Data in buffer
            ' KeyLineNum is stored only for indexes with AllowDupKey, so nodes of different
            ' indexes have different layouts. ReadNode must branch on the same flag.
            If IndexDesc(IndexNum).AllowDupKey Then
                PutVal(inNB.KeyLineNum, NodeBuff, LclPos)                       'Record number of dup keys
            End If

            PutVal(inNB.LeftRBA, NodeBuff, LclPos)                              'Left link
            PutVal(inNB.ParentRBA, NodeBuff, LclPos)                            'Parent link
            PutVal(inNB.RightRBA, NodeBuff, LclPos)                             'Right link
            PutVal(inNB.Sentinial, NodeBuff, LclPos)                            'Unique element

        Catch ex As Exception
            Throw New Exception("RBA:" & CStr(inNB.KeyRBA) & ", WriteNode Error filling buffer: " & ex.Message)
        End Try

        If _HdrStc.Encr Then
            Try
                EncrRec(NodeBuff, LclPos)
            Catch ex As Exception
                Throw New Exception("RBA:" & CStr(inNB.KeyRBA) & ",  WriteNode Encryption error: " & ex.Message)
            End Try
        End If

        ' This is checked after encryption because the encrypted buffer is what goes to disk, and
        ' it must fit the fixed node slot.
        If NodeBuff.Length > _HdrStc.NodeLen(IndexNum) Then Throw New Exception("RBA:" & CStr(inNB.KeyRBA) & ",  WriteNode Node too long(" & NodeBuff.Length & ")")

        ' A KeyRBA below 1 means the node has no disk slot yet. One is taken from the available
        ' list, and since inNB is ByRef the caller's record keeps that position.
        If inNB.KeyRBA < 1 Then inNB.KeyRBA = GetDskNodeFromAvail(IndexNum)
        _fs.Seek(inNB.KeyRBA, SeekOrigin.Begin)                                 'Point to the required record
        ' The full NodeLen for the index is written whatever LclPos reached. Every slot in a tree
        ' keeps the same size, and ReadNode can always read a fixed length.
        _fs.Write(NodeBuff, 0, _HdrStc.NodeLen(IndexNum))                       'Write it to disk
        _fs.Flush()                                                             'Write to disk

        ' The node now matches disk, so no further write is needed until it changes again.
        inNB.Update = False
    End Sub
#End Region
#Region "Data Data Read/Write Functions"
    ''' <summary>
    ''' The data part sits _dataDataOffset bytes past the record's RBA. For example, with an offset
    ''' of 40, a record at RBA 5000 has its data at 5040.
    ''' </summary>
    Private Function ReadDataData(ByVal inRBA As Int64) As Byte()
        Dim LclRet As Integer                       'Return from subroutines
        Dim ErrMsg As String                        'What to return on error

        ' Positions below _FileDataOffset belong to the headers and node area, so data reads and
        ' writes refuse them.
        If inRBA < _FileDataOffset Then Throw New Exception("Data RBA (" & CStr(inRBA) & ") < file data offset (" & CStr(_FileDataOffset) & ")")

        'Data is pointer to first "DataHdr" and DataLen is the MaxLen of the data 
        Dim DataDataBuff(_HdrStc.DataDataLen - 1) As Byte        'Buffer to put into

        'Read in the Data
        _fs.Seek(inRBA + _dataDataOffset, SeekOrigin.Begin)                             'Point to the required record
        LclRet = _fs.Read(DataDataBuff, 0, DataDataBuff.Length)                     'Read it in
        If LclRet <> DataDataBuff.Length Then
            ErrMsg = "Read Data record error: Too short (" & CStr(LclRet) & ")"
            GoTo OutErr
        Else
            'Normally DecrRec would go here, but data is decr on the way in / out
        End If

OutErr:
        If ErrMsg <> "" Then Throw New Exception(ErrMsg)

        Return DataDataBuff
    End Function

    Private Sub WriteDataData(ByVal inRBA As Long, ByVal inBuff() As Byte)

        If inRBA < _FileDataOffset Then Throw New Exception("Data RBA (" & CStr(inRBA) & ") < file data offset (" & CStr(_FileDataOffset) & ")")
        If inBuff.Length > _HdrStc.DataDataLen Then Throw New Exception("Output len (" & CStr(inBuff.Length) & ") > DataLen (" & CStr(_HdrStc.DataDataLen) & ")")

        _fs.Seek(inRBA + _dataDataOffset, SeekOrigin.Begin)                             'Point to the required record
        ' This always writes DataDataLen bytes, so inBuff must be exactly that long. A longer
        ' buffer is rejected above, and a shorter one makes FileStream.Write throw.
        _fs.Write(inBuff, 0, _HdrStc.DataDataLen)                                   'Write to disk
        _fs.Flush()                                                                 'Write to disk

    End Sub

#End Region
#Region "Data Header Read/Write Functions"
    ''' <summary>
    ''' The data header lives at inRBA + _dataHdrOffset and holds PrevRBA, NextRBA, one NodeRBA per
    ''' index, then RRN. Each value is range-checked, and the first bad one throws.
    ''' </summary>
    Private Function ReadDataHdr(ByVal inRBA As Int64) As DataHdrRec

        Dim ErrMsg As String                            'What to return on error
        Dim LclIdx As Integer                           'Local indexer
        Dim BytesRead As Integer

        Dim DataHdrBuff() As Byte                       'Buffer to put into
        Dim DataHdrPos As Integer                       'Postion in the buffer

        ' This is sized from ArrUBound(IndexDesc) to hold one NodeRBA per index.
        Dim DataHdrRet As New DataHdrRec(ArrUBound(IndexDesc))

        If inRBA < _FileDataOffset Then Throw New Exception("Data RBA (" & CStr(inRBA) & ") < file data offset (" & CStr(_FileDataOffset) & ")")

        ReDim DataHdrBuff(_dataHdrLen - 1)
        _fs.Seek(inRBA + Me._dataHdrOffset, SeekOrigin.Begin)                                       'Point to the header record
        BytesRead = _fs.Read(DataHdrBuff, 0, DataHdrBuff.Length)                                       'Read it in
        If BytesRead <> DataHdrBuff.Length Then
            ErrMsg = "Read Data record error: Too short (" & CStr(BytesRead) & ")"
        Else
            DataHdrPos = 0                                                          'Start at the beginning

            Try
                GetVal(DataHdrBuff, DataHdrPos, DataHdrRet.PrevRBA)                 'Get the previous avail record
            Catch ex As Exception
                ErrMsg = ex.Message
                GoTo OutErr
            End Try
            ' A link may hold -1 or -2 as well as a real position. A value below -2 or past the
            ' current end of file is reported as a bad header.
            If DataHdrRet.PrevRBA < -2 Or DataHdrRet.PrevRBA > _fs.Length Then  'Given the length of the Data Section, this seems to be in range
                ErrMsg = "Data at RBA " & CStr(inRBA) & ", invalid PrevRBA: " & CStr(DataHdrRet.PrevRBA)
                GoTo OutErr
            End If

            Try                                                                 'Get the next avail record
                GetVal(DataHdrBuff, DataHdrPos, DataHdrRet.NextRBA)
            Catch ex As Exception
                ErrMsg = ex.Message
                GoTo OutErr
            End Try
            If DataHdrRet.NextRBA < -2 Or DataHdrRet.NextRBA > _fs.Length Then  'Given the length of the Data Section, this seems to be in range
                ErrMsg = "Data at RBA " & CStr(inRBA) & ", invalid NextRBA: " & CStr(DataHdrRet.NextRBA)
                GoTo OutErr
            End If

            For LclIdx = 0 To ArrUBound(IndexDesc)                              'Go through each node
                Try
                    GetVal(DataHdrBuff, DataHdrPos, DataHdrRet.NodeRBA(LclIdx)) 'Get the each node
                Catch ex As Exception
                    ErrMsg = ex.Message
                    GoTo OutErr
                End Try
                If DataHdrRet.NodeRBA(LclIdx) < -2 Or DataHdrRet.NodeRBA(LclIdx) > _fs.Length Then  'Given the length of the Data Section, this seems to be in range
                    ErrMsg = "Data at RBA " & CStr(inRBA) & ", Index " & IndexDesc(LclIdx).Name & ", invalid NodeRBA: " & CStr(DataHdrRet.NodeRBA(LclIdx))
                    GoTo OutErr
                End If
            Next LclIdx
            Try                                                                 'Get the RRN
                GetVal(DataHdrBuff, DataHdrPos, DataHdrRet.RRN)
            Catch ex As Exception
                ErrMsg = ex.Message
                GoTo OutErr
            End Try
            ' RRN -1 is accepted as it is. Any other value must lie from 1 to _HdrDyn.LastRRN, so
            ' the dynamic header must be read before any data header is checked.
            If DataHdrRet.RRN <> -1 And (DataHdrRet.RRN < 1 Or DataHdrRet.RRN > _HdrDyn.LastRRN) Then   'Make sure the RRN is in range
                ErrMsg = "Data at RBA " & CStr(inRBA) & ", invalid RRN: " & CStr(DataHdrRet.RRN)
                GoTo OutErr
            End If
        End If

OutErr:
        If ErrMsg <> "" Then Throw New Exception(ErrMsg)
        Return DataHdrRet
    End Function
    ''' <summary>
    ''' The field order is the same as in ReadDataHdr. Values are written without the range checks
    ''' made on reading.
    ''' </summary>
    Private Sub WriteDataHdr(ByVal inRBA As Int64, ByVal inHdr As DataHdrRec)

        Dim DataHdrBuff() As Byte                               'Buffer to put into
        Dim LclIdx As Integer
        Dim DataHdrPos As Integer

        If inRBA < _FileDataOffset Then 'Throw Error
            Throw New Exception("Data RBA (" & CStr(inRBA) & ") < file data offset (" & CStr(_FileDataOffset) & ")")
        End If

        ReDim DataHdrBuff(_dataHdrLen - 1)                                                            'Size the header
        DataHdrPos = 0                                                                      'Start at the beginning

        PutVal(inHdr.PrevRBA, DataHdrBuff, DataHdrPos)                                      'Add previous RBA
        PutVal(inHdr.NextRBA, DataHdrBuff, DataHdrPos)                                      'Add Next RBA
        For LclIdx = 0 To ArrUBound(IndexDesc)
            PutVal(inHdr.NodeRBA(LclIdx), DataHdrBuff, DataHdrPos)                          'Add each index RBA
        Next
        PutVal(inHdr.RRN, DataHdrBuff, DataHdrPos)                                          'Add equivalent RRN

        _fs.Seek(inRBA + _dataHdrOffset, SeekOrigin.Begin)                                             'Point to the header record
        _fs.Write(DataHdrBuff, 0, DataHdrBuff.Length)                                   'Write it out
        _fs.Flush()                                                                     'Write to disk
    End Sub
#End Region
#Region "Read Header and Priv or Pub Record Primatives Private and Public"
    'NOTE***************************************************************************************
    'PutVal, SetValStr and SetValZip moved to Public CLass
    Private Shared Function GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Boolean) As String
        ' Any nonzero byte reads as True, and one byte is consumed.
        If inBuff(inPos) = 0 Then
            outVal = False
        Else
            outVal = True
        End If
        inPos += 1
        Return ""
    End Function
    Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Byte)
        outVal = inBuff(inPos)
        inPos += 1
    End Sub
    Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Int16)
        ' BitConverter uses the machine's byte order, which is little-endian on Windows, so stored
        ' numbers follow that order.
        outVal = BitConverter.ToInt16(inBuff, inPos)                    'Get the number from the byte buffer
        inPos += 2                                                      'Move the position holder
    End Sub
    Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Int32)
        outVal = BitConverter.ToInt32(inBuff, inPos)                    'Get the number from the byte buffer
        inPos += 4                                                      'Move the position holder
    End Sub
    Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As Int64)
        outVal = BitConverter.ToInt64(inBuff, inPos)                    'Get the number from the byte buffer
        inPos += 8                                                      'Move the position holder
    End Sub
    ''' <summary>
    ''' A string is stored with a 4-byte length, then its ASCII characters, so "ABC" takes 7 bytes.
    ''' A zero length consumes only the prefix and gives "". A MaxLen of 0 means no cap.
    ''' </summary>
    Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal As String, Optional ByVal MaxLen As Integer = 0)
        Dim LenVal As Integer                                           'Len as given in the array

        'Get the length from the buffer
        LenVal = BitConverter.ToInt32(inBuff, inPos)                    'Get the number from the byte buffer
        inPos += 4                                                      'Move the position holder

        'Check that length is valid
        If LenVal = 0 Then                                              'No data in the buffer
            outVal = ""                                                 'Return empty string
            Exit Sub
        End If

        If MaxLen > 0 Then                                              'Do we need to check length
            If LenVal > MaxLen Then LenVal = MaxLen
        End If

        'Get the data
        outVal = ASCIIEncoding.ASCII.GetString(inBuff, inPos, LenVal)   'Get the actual string - as is, do not remove blanks
        inPos += LenVal
    End Sub
    ''' <summary>
    ''' Byte arrays use the same 4-byte length prefix as strings.
    ''' </summary>
    Private Shared Sub GetVal(ByVal inBuff() As Byte, ByRef inPos As Integer, ByRef outVal() As Byte, Optional ByVal MaxLen As Integer = 0)
        Dim LenVal As Integer                                           'Len as given in the array

        'Get the length from the buffer
        LenVal = BitConverter.ToInt32(inBuff, inPos)                    'Get the number from the byte buffer
        inPos += 4                                                      'Move the position holder

        'Check that length is valid
        If LenVal = 0 Then                                              'No data in the buffer
            ' An empty stored array comes back as Nothing, not as a zero-length array, so ReadNode
            ' can leave KeyBuff as Nothing.
            outVal = Nothing
            Exit Sub
        End If

        If MaxLen > 0 Then                                              'Do we need to check length
            If LenVal > MaxLen Then LenVal = MaxLen
        End If

        'Get the data
        ReDim outVal(LenVal - 1)
        Array.Copy(inBuff, inPos, outVal, 0, LenVal)
        inPos += LenVal
    End Sub

#End Region

End Class
