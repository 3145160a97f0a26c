' Stores one index of a keyed file as a binary tree whose nodes carry a color and black sentinel
' leaves, as a red-black tree does. Nodes live either in memory or in a buffer of node records
' owned by ISAMFile. ISAMKey wraps a key's column bytes and line id and orders keys through
' ISAMFile.CompKey, and ISAMNode orders nodes by those keys. For a disk node, each property first
' calls SwapIn to find the node's slot in _NodeBuff, then reads the record, or on a write changes
' it and sets Update. Links are stored as RBAs and turned back into node objects on every read.
Option Explicit On

''' <summary>
''' Holder of creation settings with defaults: no encryption, empty key strings and table name, zero
''' segment size, MaxLenErr off, and AppRelease left as Nothing.
''' </summary>
Public Class CreateAttrs
    Public Encryption As Boolean = False
    Public AESIV As String = ""
    Public AESKey As String = ""
    Public RRNSegSize As Integer = 0
    Public TableName As String = ""
    Public MaxLenErr As Boolean = False
    Public AppRelease As Version
End Class

''' <summary>
''' One node record. ISAMFile keeps these in _NodeBuff per index for disk nodes. A memory node owns
''' a single record as _memBuff and uses only memKeyValue, DataRBA, Color, Sentinial and the object
''' links Left, Right and Parent.
''' </summary>
Class NodeBuffRec
    Public Active As Boolean
    Public KeyBuff() As Byte        'Key columns
    Public KeyLineNum As Long       'Index Used to get data buff
    Public memKeyValue As Object    'ISAMKey
    Public DataRBA As Long          'Readonly
    Public KeyRBA As Long           'Readonly
    Public Color As Int32
    Public LastActTime As DateTime
    ''' <summary>
    ''' Set by every ISAMNode setter on a disk node to mark the record as changed in the buffer.
    ''' </summary>
    Public Update As Boolean
    ''' <summary>
    ''' Link positions used by disk nodes. A value below 1 reads back as no parent, or as a sentinel
    ''' child (see NodeFromRBA).
    ''' </summary>
    Public LeftRBA As Long
    Public RightRBA As Long
    Public ParentRBA As Long
    Public Left As ISAMNode    'LeftRBA = RBA of node in Left
    Public Right As ISAMNode   'RightRBA = RBA of node in Right
    Public Parent As ISAMNode  'ParentRBA = RBA of Parent
    Public Sentinial As Boolean
End Class

''' <summary>
''' Key of one index entry: the key column bytes plus the line id. It can only be compared with keys
''' of the same index.
''' </summary>
Public Class ISAMKey
    Private _indexNum As Integer
    Private _isamfile As ISAMFile
    Friend _keyBuff() As Byte  'Buff of Original Key columns
    Friend _keyLineNum As Long 'Line Id of Original Key and Data columns

    Public Sub New(ByVal IsamFile As ISAMFile, ByVal IndexNum As Integer, _
                   ByVal KeyBuff() As Byte, ByVal KeyLineNum As Long)
        _isamfile = IsamFile
        _indexNum = IndexNum
        _keyBuff = KeyBuff
        _keyLineNum = KeyLineNum
    End Sub

    ''' <summary>
    ''' Nothing sorts below any key, so a key compared with Nothing is greater, and two Nothings are
    ''' equal. Keys from different indexes throw instead of comparing. Otherwise the result comes
    ''' from ISAMFile.CompKey, which gets both buffers and line ids along with the first key's index
    ''' number and its file's index and column descriptions.
    ''' </summary>
    Private Shared Function Comp(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Integer
        'Returns 1 if X1 > X2, 0 if X1 = X2, and 2 if X1 < X2
        If x1 Is Nothing And x2 Is Nothing Then Return 0
        If x1 IsNot Nothing And x2 Is Nothing Then Return 1
        If x1 Is Nothing And x2 IsNot Nothing Then Return 2
        If x1._indexNum <> x2._indexNum Then
            Throw New Exception("Index numbers are not equal(" & _
                                x1._indexNum & ", " & x2._indexNum & ").")
        End If
        Return ISAMFile.CompKey(x1._keyBuff, x2._keyBuff, x1._keyLineNum, _
                                x2._keyLineNum, x1._indexNum, _
                                x1._isamfile.IndexDesc, x1._isamfile.DataColDesc)
    End Function

    ''' <summary>
    ''' Each operator maps Comp's three-way code: 1 greater, 0 equal, 2 less. For example, with x1
    ''' Nothing and x2 a key, Comp gives 2, so x1 &lt; x2 and x1 &lt;= x2 are True and x1 = x2 is
    ''' False.
    ''' </summary>
    Public Shared Operator =(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return False
            Case 0
                Return True
            Case 2
                Return False
        End Select
    End Operator

    Public Shared Operator <>(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return True
            Case 0
                Return False
            Case 2
                Return True
        End Select
    End Operator

    Public Shared Operator >(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return True
            Case 0
                Return False
            Case 2
                Return False
        End Select
    End Operator

    Public Shared Operator <(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return False
            Case 0
                Return False
            Case 2
                Return True
        End Select
    End Operator

    Public Shared Operator >=(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return True
            Case 0
                Return True
            Case 2
                Return False
        End Select
    End Operator

    Public Shared Operator <=(ByVal x1 As ISAMKey, ByVal x2 As ISAMKey) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return False
            Case 0
                Return True
            Case 2
                Return True
        End Select
    End Operator

    ''' <summary>
    ''' Text form of the key, built by the file from the index number, key bytes and line id.
    ''' </summary>
    Public Function ToCharString() As String
        Return _isamfile.KeyBuffToStr(_indexNum, _keyBuff, _keyLineNum)
    End Function
End Class

''' <summary>
''' Tree node of one index. It is backed either by its own NodeBuffRec (_stgType = _memory, made by
''' the parameterless constructor) or by a slot in the file's _NodeBuff (_stgType = _disk). A disk
''' node holds only its RBA and a slot position, so ISAMNode objects with the same RBA read and
''' write the same record.
''' </summary>
Public Class ISAMNode
    Private _isamfile As ISAMFile
    Private _indexNum As Integer
    ''' <summary>
    ''' Slot of this node in _NodeBuff. It is reassigned from SwapIn before every access, so no code
    ''' relies on the slot staying the same between calls.
    ''' </summary>
    Private _nbPos As Int32
    Private _memBuff As NodeBuffRec
    Private _stgType As Integer 'Indicates whether the node is in memory or on disk.
    ''' <summary>
    ''' Set only by the constructor that swaps a node in by RBA, and left at 0 by the others. The
    ''' DataRBA property reads the record itself instead.
    ''' </summary>
    Friend _dataRBA As Long
    Private Const _memory As Integer = 0    '0 Node is in memory
    Private Const _disk As Integer = 1      '1 Node is on disk
    Private Const _nullRBA As Long = -1     '-1 Means Null RBA.
    Friend RBA As Long

    ''' <summary>
    ''' Memory node, as NodeFromRBA uses for sentinels. Its links are object references, not RBAs.
    ''' </summary>
    Public Sub New()
        _memBuff = New NodeBuffRec
        _stgType = _memory
    End Sub

    ''' <summary>
    ''' Expects nbPos to be a slot that already holds the record. RBA is read from that slot's
    ''' KeyRBA, and no swap is done here.
    ''' </summary>
    Friend Sub New(ByVal inTree As ISAMFile, ByVal inIndexNum As Integer, ByVal nbPos As Integer)
        'Sub to create the first node when ISAMTree is instantiated
        _isamfile = inTree
        _indexNum = inIndexNum
        _nbPos = nbPos
        RBA = _isamfile._NodeBuff(_indexNum, _nbPos).KeyRBA
        _stgType = _disk
    End Sub

    ''' <summary>
    ''' Loads the record at inRBA into the buffer, passing StartPos on to SwapIn, and keeps the
    ''' returned slot. RBA is then read back from the slot's KeyRBA.
    ''' </summary>
    Friend Sub New(ByVal inTree As ISAMFile, ByVal inIndexNum As Integer, ByVal inRBA As Long, ByVal StartPos As Integer)
        _isamfile = inTree
        _indexNum = inIndexNum
        _nbPos = SwapIn(inRBA, StartPos)
        RBA = _isamfile._NodeBuff(_indexNum, _nbPos).KeyRBA
        _stgType = _disk
        _dataRBA = _isamfile._NodeBuff(_indexNum, _nbPos).DataRBA
    End Sub

    ''' <summary>
    ''' Public read-only wrappers over the Friend properties below, so outside code can walk the
    ''' tree without changing it.
    ''' </summary>
    Public Function GetLeft() As ISAMNode
        Return Left
    End Function

    Public Function GetRight() As ISAMNode
        Return Right
    End Function

    Public Function GetParent() As ISAMNode
        Return Parent
    End Function

    Public Function GetKeyValue() As ISAMKey
        Return KeyValue
    End Function

    Public Function GetColor() As Int32
        Return Color
    End Function

    Public Function GetSentinial() As Boolean
        Return Sentinial
    End Function

    Friend Property KeyValue() As ISAMKey
        Get
            ' A disk node builds a new ISAMKey object from the slot's bytes and line id on every
            ' read. Replacing the node's key therefore needs the setter.
            Select Case _stgType
                Case _memory
                    Return CType(_memBuff.memKeyValue, ISAMKey)
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    Return New ISAMKey(_isamfile, _indexNum, _isamfile._NodeBuff(_indexNum, _nbPos).KeyBuff, _isamfile._NodeBuff(_indexNum, _nbPos).KeyLineNum)
                Case Else
                    Throw New Exception("Invalid type")
            End Select
        End Get
        Set(ByVal Value As ISAMKey)
            'Don't change KeyValue for existing nodes
            Select Case _stgType
                Case _memory
                    _memBuff.memKeyValue = Value
                Case _disk
                    ' Each disk setter allows writes only when _fileAccess is ReadWrite or 0, and
                    ' throws otherwise. The check runs before SwapIn, so a refused write swaps
                    ' nothing in.
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).KeyBuff = Value._keyBuff
                    _isamfile._NodeBuff(_indexNum, _nbPos).KeyLineNum = Value._keyLineNum
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Stored on disk as ParentRBA. A parent RBA below 1 reads back as Nothing, because NodeFromRBA
    ''' is called with inLR False; only child links become sentinels.
    ''' </summary>
    Friend Property Parent() As ISAMNode
        Get
            Select Case _stgType
                Case _memory
                    Return _memBuff.Parent
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    Return NodeFromRBA(_isamfile._NodeBuff(_indexNum, _nbPos).ParentRBA, False)
                Case Else
                    Throw New Exception("Invalid type")
            End Select
        End Get
        Set(ByVal Value As ISAMNode)
            Select Case _stgType
                Case _memory
                    _memBuff.Parent = Value
                Case _disk
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    ' The link's RBA is taken before this node's SwapIn because reading
                    ' Value.Sentinial may swap Value's own record in. This node's slot is
                    ' therefore found afterwards. Nothing or a sentinel is saved as -1.
                    Dim ParentRBA As Long = RBAFromNode(Value)
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).ParentRBA = ParentRBA
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Child link. An RBA below 1 yields a black sentinel whose Parent is this node, so code at a
    ''' leaf gets a node it can read Color and Parent from instead of Nothing.
    ''' </summary>
    Friend Property Left() As ISAMNode
        Get
            Select Case _stgType
                Case _memory
                    Return _memBuff.Left
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    ' Each read at an empty link makes a new sentinel object. For example, LeftRBA
                    ' = -1, as the setter writes for Nothing or a sentinel, gives a different
                    ' sentinel on every call, and changes made to one are not kept.
                    Return NodeFromRBA(_isamfile._NodeBuff(_indexNum, _nbPos).LeftRBA, True)
                Case Else
                    Throw New Exception("Invalid type")
            End Select
        End Get
        Set(ByVal Value As ISAMNode)
            Select Case _stgType
                Case _memory
                    _memBuff.Left = Value
                Case _disk
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    Dim LeftRBA As Long = RBAFromNode(Value)
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).LeftRBA = LeftRBA
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    Friend Property Right() As ISAMNode
        Get
            Select Case _stgType
                Case _memory
                    Return _memBuff.Right
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    Return NodeFromRBA(_isamfile._NodeBuff(_indexNum, _nbPos).RightRBA, True)
                Case Else
                    Throw New Exception("Invalid type")
            End Select
        End Get
        Set(ByVal Value As ISAMNode)
            Select Case _stgType
                Case _memory
                    _memBuff.Right = Value
                Case _disk
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    Dim RightRBA As Long = RBAFromNode(Value)
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).RightRBA = RightRBA
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Sentinels made by NodeFromRBA are set to ISAMFile._black.
    ''' </summary>
    Friend Property Color() As Int32
        Get
            Select Case _stgType
                Case _memory
                    Return _memBuff.Color
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    Return _isamfile._NodeBuff(_indexNum, _nbPos).Color
            End Select
        End Get
        Set(ByVal Value As Int32)
            Select Case _stgType
                Case _memory
                    _memBuff.Color = Value
                Case _disk
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).Color = Value
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' True for the memory nodes that NodeFromRBA makes for empty child links. A disk record
    ''' returns whatever Sentinial value was last written to it.
    ''' </summary>
    Friend Property Sentinial() As Boolean
        Get
            Select Case _stgType
                Case _memory
                    Return _memBuff.Sentinial
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    Return _isamfile._NodeBuff(_indexNum, _nbPos).Sentinial
            End Select
        End Get
        Set(ByVal Value As Boolean)
            Select Case _stgType
                Case _memory
                    _memBuff.Sentinial = Value
                Case _disk
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).Sentinial = Value
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Position of the node's data. Unlike the _dataRBA field captured at construction, this reads
    ''' the current record on each access.
    ''' </summary>
    Friend Property DataRBA() As Long
        Get
            Select Case _stgType
                Case _memory
                    Return _memBuff.DataRBA
                Case _disk
                    _nbPos = SwapIn(RBA, _nbPos)
                    Return _isamfile._NodeBuff(_indexNum, _nbPos).DataRBA
                Case Else
                    Throw New Exception("Invalid type")
            End Select
        End Get
        Set(ByVal Value As Long)
            Select Case _stgType
                Case _memory
                    _memBuff.DataRBA = Value
                Case _disk
                    If _isamfile._fileAccess <> ISAMAccess.ReadWrite And _isamfile._fileAccess <> 0 Then Throw New Exception("ISAMFile is not opened for ReadWrite.")
                    _nbPos = SwapIn(RBA, _nbPos)
                    _isamfile._NodeBuff(_indexNum, _nbPos).DataRBA = Value
                    _isamfile._NodeBuff(_indexNum, _nbPos).Update = True
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Nodes are ordered by key, not by identity: two different nodes with equal keys are "=".
    ''' Compare RBAs when the same node is meant. Nothing sorts below any node, and a sentinel sorts
    ''' below any real node.
    ''' </summary>
    Private Shared Function Comp(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Integer
        'Returns 1 if X1 > X2, 0 if X1 = X2, and 2 if X1 < X2
        If x1 Is Nothing And x2 Is Nothing Then Return 0
        If x1 IsNot Nothing And x2 Is Nothing Then Return 1
        If x1 Is Nothing And x2 IsNot Nothing Then Return 2

        ' The sentinel checks run before the index check, so a sentinel compares with a node of
        ' any index without throwing. For disk nodes, reading Sentinial swaps both records in.
        If x1.Sentinial And x2.Sentinial Then Return 0   'Sentinials are less than values
        If Not x1.Sentinial And x2.Sentinial Then Return 1
        If x1.Sentinial And Not x2.Sentinial Then Return 2

        If x1._indexNum <> x2._indexNum Then
            Throw New Exception("Index numbers are not equal(" & _
                                x1._indexNum & ", " & x2._indexNum & ").")
        End If

        ' Two comparisons are used instead of one three-way call, so for disk nodes each key can
        ' be read and built up to twice.
        If x1.KeyValue > x2.KeyValue Then Return 1
        If x1.KeyValue < x2.KeyValue Then Return 2
        Return 0
    End Function

    ''' <summary>
    ''' Because Comp treats two Nothings as equal, x = Nothing is True only when x is Nothing. A
    ''' sentinel = Nothing is False, since Nothing sorts below it.
    ''' </summary>
    Public Shared Operator =(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return False
            Case 0
                Return True
            Case 2
                Return False
        End Select
    End Operator

    Public Shared Operator <>(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return True
            Case 0
                Return False
            Case 2
                Return True
        End Select
    End Operator

    Public Shared Operator >(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return True
            Case 0
                Return False
            Case 2
                Return False
        End Select
    End Operator

    Public Shared Operator <(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return False
            Case 0
                Return False
            Case 2
                Return True
        End Select
    End Operator

    Public Shared Operator >=(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return True
            Case 0
                Return True
            Case 2
                Return False
        End Select
    End Operator

    Public Shared Operator <=(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        Select Case Comp(x1, x2)
            Case 1
                Return False
            Case 0
                Return True
            Case 2
                Return True
        End Select
    End Operator

    ''' <summary>
    ''' All record access for this node goes through here. The file finds or loads the record at
    ''' inRBA for this node's index, with startPos passed along, and returns the slot to use.
    ''' </summary>
    Private Function SwapIn(ByVal inRBA As Long, ByVal startPos As Integer) As Integer
        'Returns nbPos
        Return _isamfile.SwapInDisk(inRBA, _indexNum, startPos)
    End Function

    Friend Function NodeFromRBA(ByVal inRBA As Long, ByVal inLR As Boolean) As ISAMNode
        'inLR = Is this node in Left or Right (for creating the Sentinial)
        If inRBA < 1 Then
            If Not inLR Then Return Nothing
            Dim tmpNode As New ISAMNode
            tmpNode.Sentinial = True
            tmpNode.Parent = Me
            tmpNode.Color = ISAMFile._black
            Return tmpNode
        Else
            ' The target record is swapped in first, and its slot is handed to the constructor
            ' that takes an already loaded slot. The start position passed is -1 because this
            ' node's own _nbPos says nothing about where the other record sits.
            Dim tmpPos As Integer = SwapIn(inRBA, -1) 'nb Pos
            Return New ISAMNode(_isamfile, _indexNum, tmpPos)
        End If
    End Function

    Friend Function RBAFromNode(ByVal inNode As ISAMNode) As Long
        'Returns -1 for nothing or sentinial node
        If inNode Is Nothing Then Return -1
        If inNode.Sentinial Then Return -1
        ' A disk node returns its RBA as is. A memory node that is not a sentinel returns its RBA
        ' field, which the parameterless constructor leaves at 0, and NodeFromRBA reads 0 back as
        ' no node.
        Return inNode.RBA
    End Function
End Class
