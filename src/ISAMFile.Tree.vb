' Checks and maintains the on-disk structures of an ISAM file: the doubly linked chain of data
' records, one red-black key tree per index, and the red-black tree of RRN segments. The Ver*
' routines walk those structures, log each fault through AddRtnStr and mostly return True when
' they find one. AddNode and DeleteNode change an index tree, then hand off to the InsertCase and
' DeleteCase chains, which recolor and rotate until the red-black rules hold again. Each Left,
' Right or Parent read yields a fresh node wrapper, so node identity is always tested with
' SameNode and never with Is.
Imports System.IO

Partial Public Class ISAMFile


#Region "Verify"
    ''' <summary>
    ''' Follows the data chain forward from fPtr through NextRBA and returns True at the first
    ''' fault. _verNodeCount holds the number of records passed before the walk stopped; callers can
    ''' compare it with an expected count.
    ''' </summary>
    Private Function VerFwdDataRec(ByVal ErrStr As String, ByVal fPtr As Long, ByVal lPtr As Long) As Boolean
        Dim DHdr As DataHdrRec
        Dim RecLen As Integer
        Dim RBA As Long

        ' A data record is laid out as lock area, then header, then data. Every record in the
        ' chain must fit whole inside the file.
        RecLen = Me._dataLockLen + Me._dataHdrLen + Me._HdrStc.DataDataLen
        Me._verNodeCount = 0
        RBA = fPtr
        Do While RBA <> -1
            ' No record may start inside the file header. The dynamic header ends at _HdrDynOffset
            ' + HdrDynLen.
            If RBA < _HdrDynOffset + Me._HdrDyn.HdrDynLen Then
                Me.AddRtnStr(ErrStr & ", RBA (" & RBA & ") is < Header Len (" & _HdrDynOffset + Me._HdrDyn.HdrDynLen & ")")
                Return True
            End If

            ' Example: with RecLen 100 and a stream length of 1000, RBA 950 fails because 950 +
            ' 100 > 1000. RBA 900 fits exactly and passes.
            If RBA + RecLen > Me._fs.Length Then
                Me.AddRtnStr(ErrStr & ", RBA + recl (" & RBA & ") > EOD(" & Me._fs.Length & ")")
                Return True
            End If

            Try
                DHdr = Me.ReadDataHdr(RBA)
            Catch ex As Exception
                Me.AddRtnStr("Error reading " & ErrStr & "at RBA (" & RBA & "):" & ex.Message)
                Return True
            End Try

            ' The chain end and lPtr must agree both ways. A record with NextRBA -1 must be lPtr,
            ' and lPtr must not be followed by another record.
            If DHdr.NextRBA = -1 Then
                If RBA <> lPtr Then
                    Me.AddRtnStr(ErrStr & ", Last pointer not last in chain.")
                    Return True
                End If
            Else
                If RBA = lPtr Then
                    Me.AddRtnStr(ErrStr & ", Last pointer set to not last in chain.")
                    Return True
                End If
            End If

            Me._verNodeCount += 1
            RBA = DHdr.NextRBA
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Mirror of VerFwdDataRec. It starts at lPtr, follows PrevRBA, and checks that only fPtr has
    ''' PrevRBA -1. _verNodeCount is reset, so a forward count must be saved before this runs.
    ''' </summary>
    Private Function VerBkwDataRec(ByVal ErrStr As String, ByVal fPtr As Long, ByVal lPtr As Long) As Boolean
        Dim DHdr As DataHdrRec
        Dim RecLen As Integer
        Dim RBA As Long

        RecLen = Me._dataLockLen + Me._dataHdrLen + Me._HdrStc.DataDataLen
        Me._verNodeCount = 0
        ' The walk ends when PrevRBA reaches -1, which is the marker for no record.
        RBA = lPtr
        Do While RBA <> -1
            If RBA < _HdrDynOffset + Me._HdrDyn.HdrDynLen Then
                Me.AddRtnStr(ErrStr & ", RBA (" & RBA & ") is < Header Len (" & _HdrDynOffset + Me._HdrDyn.HdrDynLen & ")")
                Return True
            End If

            If RBA + RecLen > Me._fs.Length Then
                Me.AddRtnStr(ErrStr & ", RBA + recl (" & RBA & " > EOD(" & Me._fs.Length & ")")
                Return True
            End If

            Try
                DHdr = Me.ReadDataHdr(RBA)
            Catch ex As Exception
                Me.AddRtnStr("Error reading " & ErrStr & "at RBA (" & RBA & "):" & ex.Message)
                Return True
            End Try

            If DHdr.PrevRBA = -1 Then
                If RBA <> fPtr Then
                    Me.AddRtnStr(ErrStr & ", First pointer not last in chain.")
                    Return True
                End If
            Else
                If RBA = fPtr Then
                    Me.AddRtnStr(ErrStr & ", First pointer set to not last in chain.")
                    Return True
                End If
            End If

            Me._verNodeCount += 1
            RBA = DHdr.PrevRBA
        Loop

        Return False
    End Function

    ''' <summary>
    ''' Walks every data record from FData in chain order. It checks that RRNs rise strictly along
    ''' the chain, and that each index's NodeRBA names a node whose DataRBA points back to this
    ''' record.
    ''' </summary>
    Private Function VerDataHdrs(ByVal StopOnErr As Boolean) As String
        Dim RBA As Long
        Dim DataHdr As DataHdrRec
        Dim N As ISAMNode
        Dim i As Integer
        Dim VerNodes As Boolean
        Dim prevRRN As Long

        ' Starting at -1 lets a first RRN of 0 or more pass. Example: the sequence 3, 5, 5 flags
        ' the third record, because 5 is not greater than 5.
        prevRRN = -1
        RBA = Me._HdrDyn.FData
        Do While RBA <> -1

            DataHdr = Me.ReadDataHdr(RBA)
            If DataHdr.RRN <= prevRRN Then
                Me.AddRtnStr("Data rec at RBA " & RBA & ", RRN (" & DataHdr.RRN & ") not greater than prev (" & prevRRN & ").")
                If StopOnErr Then
                    Return True
                End If
            End If
            prevRRN = DataHdr.RRN

            For i = 0 To ArrUBound(Me.IndexDesc)
                Try
                    ' A bad NodeRBA can make the node constructor throw. That case is turned into
                    ' Nothing, so it is reported the same way as a missing node.
                    N = New ISAMNode(Me, i, DataHdr.NodeRBA(i), -1)
                Catch ex As Exception
                    N = Nothing
                End Try

                If N Is Nothing Then
                    Me.AddRtnStr("Data rec at RBA " & RBA & ", Pointer to node key (" & DataHdr.NodeRBA(i) & ") does not point to a valid node key.")
                    If StopOnErr Then Return True
                    ' Without StopOnErr, the other indexes of this record are skipped after the
                    ' first fault, and the walk goes on to the next record.
                    Exit For
                End If

                If Not (N.DataRBA = RBA) Then
                    Me.AddRtnStr("Data rec at RBA " & RBA & ", Node key's Data RBA pointer (" & DataHdr.NodeRBA(i) & ") does not point to this data record.")
                    If StopOnErr Then Return True
                    Exit For
                End If
            Next

            RBA = DataHdr.NextRBA
        Loop

        Return VerNodes
    End Function

    ''' <summary>
    ''' Checks the search order only between each node and its direct children, going down both
    ''' sides. The check is strict, so a child whose key equals its parent's key is reported.
    ''' Returns True at the first fault.
    ''' </summary>
    Private Function VerOrder(ByVal n As ISAMNode, ByVal IndexNum As Integer) As Boolean
        Dim rtn As Boolean

        If Not n.Left.Sentinial Then
            If n.Left.KeyValue >= n.KeyValue Then
                Me.AddRtnStr("Index " & Me.IndexDesc(IndexNum).Name & ", Key " & n.KeyValue.ToCharString & " Left order error")
                Return True
            End If
            rtn = VerOrder(n.Left, IndexNum) : If rtn Then Return rtn
        End If

        If Not n.Right.Sentinial Then
            If n.Right.KeyValue <= n.KeyValue Then
                Me.AddRtnStr("Index " & Me.IndexDesc(IndexNum).Name & ", Key " & n.KeyValue.ToCharString & " Right order error")
                Return True
            End If
            rtn = VerOrder(n.Right, IndexNum) : If rtn Then Return rtn
        End If

        Return False
    End Function

    ''' <summary>
    ''' Checks that no red node has a red child. A red fault returns True at once and does not
    ''' recurse further. A fault found lower in the tree stops the walk only when StopOnErr is set.
    ''' </summary>
    Private Function VerRB(ByVal IndexNum As Integer, ByVal n As ISAMNode, Optional ByVal StopOnErr As Boolean = False) As Boolean
        Dim rtn As Boolean
        Dim KeyStr As String

        If n.Color = _red Then
            If n.Left.Color = _red OrElse n.Right.Color = _red Then
                ' A sentinel can reach this point only as the node passed in; the recursion itself
                ' never steps into sentinel children. Sentinels have no usable key, so a fixed
                ' label is printed instead.
                If n.Sentinial Then
                    KeyStr = "**Sentinial**"
                Else
                    KeyStr = n.KeyValue.ToCharString
                End If

                Me.AddRtnStr("Index " & Me.IndexDesc(IndexNum).Name & ", Key " & KeyStr & ", Red Error (L=" & n.Left.Color & ",R=" & n.Right.Color & ")")
                Return True
            End If
        End If

        If Not n.Left.Sentinial Then
            rtn = VerRB(IndexNum, n.Left, StopOnErr)
            If rtn And StopOnErr Then Return rtn
        End If

        If Not n.Right.Sentinial Then
            rtn = VerRB(IndexNum, n.Right, StopOnErr)
            If rtn And StopOnErr Then Return rtn
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the black height of the subtree at n, or -1 once a mismatch is found with StopOnErr
    ''' set. A Nothing node counts 0.
    ''' </summary>
    Private Function VerBlackCount(ByVal n As ISAMNode, ByVal IndexNum As Integer, Optional ByVal StopOnErr As Boolean = False) As Integer
        Dim nLBC As Integer
        Dim nRBC As Integer
        Dim blackcount As Integer
        Dim KeyStr As String

        If n Is Nothing Then Return (0)
        ' Example: a black node whose two subtrees each report 1 returns 2. A red node in the same
        ' spot returns 1.
        If n.Color = _black Then blackcount = 1

        nLBC = VerBlackCount(n.Left, IndexNum, StopOnErr)
        nRBC = VerBlackCount(n.Right, IndexNum, StopOnErr)

        ' -1 from either side is passed straight up. A single StopOnErr fault therefore ends the
        ' whole count without more messages.
        If (nLBC = -1 Or nRBC = -1) Then
            Return -1
        ElseIf nLBC <> nRBC Then
            If n.Sentinial Then
                KeyStr = "**Sentinial**"
            Else
                KeyStr = n.KeyValue.ToCharString
            End If
            Me.AddRtnStr(KeyStr & ", Black Count error (L=" & nLBC & ", R=" & nRBC & ")")
            ' Without StopOnErr the mismatch is logged only. The left count is then used as this
            ' subtree's height, so checking can go on.
            If StopOnErr Then Return -1
        End If

        Return (blackcount + nLBC)
    End Function

    ''' <summary>
    ''' Visits the index tree in key order, left subtree first. For each node it reads the data
    ''' header at DataRBA and checks that the header's NodeRBA for this index points back to the
    ''' node.
    ''' </summary>
    Private Function VerNodeInfo(ByVal IndexNum As Integer, ByVal n As ISAMNode, ByVal StopOnErr As Boolean) As Boolean
        Dim rtn As Boolean
        Dim DHdr As DataHdrRec

        If Not n.Left.Sentinial Then
            rtn = VerNodeInfo(IndexNum, n.Left, StopOnErr)
            If rtn And StopOnErr Then Return True
        End If

        Try
            DHdr = Me.ReadDataHdr(n.DataRBA)
        Catch ex As Exception
            Me.AddRtnStr("Index " & Me.IndexDesc(IndexNum).Name & ", Key " & n.KeyValue.ToCharString & ", " & _
                         " Error retrieving data record: " & ex.Message)
            If StopOnErr Then Return (True)
            ' If the data header cannot be read, there is nothing to compare. The jump skips the
            ' back-pointer test but still visits the right subtree.
            GoTo skipright
        End Try

        If Not (DHdr.NodeRBA(IndexNum) = n.RBA) Then
            Me.AddRtnStr("Index " & Me.IndexDesc(IndexNum).Name & ", Key " & n.KeyValue.ToCharString & ", " & _
                         " data record's NodeRBA (" & DHdr.NodeRBA(IndexNum) & ") does not match Node's RBA (" & _
                         n.RBA & ".")
            If StopOnErr Then Return True
        End If
skipright:
        If Not n.Right.Sentinial Then
            rtn = VerNodeInfo(IndexNum, n.Right, StopOnErr) : If rtn And StopOnErr Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' For each RRN from 1 up to LastRRN - 1, looks up the record's RBA in the RRN segment map. It
    ''' then checks that the record stored there carries that same RRN.
    ''' </summary>
    Private Function VerRRNSeg(ByVal StopOnErr As Boolean) As Boolean
        Dim i As Long
        Dim VerRet As Boolean
        Dim Dhdr As DataHdrRec
        Dim RBA As Long

        For i = 1 To Me._HdrDyn.LastRRN - 1
            Try
                RBA = Me.GetRRNSegRBA(i)
                ' -1 from GetRRNSegRBA means no record holds this RRN, so it is skipped and not
                ' reported.
                If Not RBA = -1 Then
                    Dhdr = Me.ReadDataHdr(RBA)
                    If Not Dhdr.RRN = i Then
                        Me.AddRtnStr("Error retrieving Data rec at RRN " & i & ": RRN mismatch (" & i & ", " & Dhdr.RRN & ").")
                        VerRet = True : If StopOnErr Then Return VerRet
                    End If
                End If
            Catch ex As Exception
                Me.AddRtnStr("Error retrieving Data rec at RRN " & i & ": " & ex.Message)
                ' Errors are collected in VerRet, so without StopOnErr every RRN is checked and
                ' the result is True if any of them failed.
                VerRet = True : If StopOnErr Then Return VerRet
            End Try
        Next
        Return VerRet
    End Function
#End Region

#Region "AddNode"
    ''' <summary>
    ''' Builds the key for one index from a row and links a new key node to data record dRBA.
    ''' Returns "" on success, or a message when the key is too long. In that case nothing is
    ''' written.
    ''' </summary>
    Private Function AddNode(ByVal DataValue As DataRow, ByVal IndexNum As Integer, ByVal dRBA As Long) As String
        Dim newbuff() As Byte
        Dim KeyStart As Long
        Dim NewKeyVal As ISAMKey
        Dim parentNode As ISAMNode
        Dim Y As ISAMNode
        Dim X As ISAMNode

        ' When duplicate keys are allowed, FindNodeHighLow supplies KeyStart, and it becomes part
        ' of the new ISAMKey. When duplicates are not allowed, KeyStart is -1.
        If Me.IndexDesc(IndexNum).AllowDupKey Then
            KeyStart = Me.FindNodeHighLow(DataValue, IndexNum)
        Else
            KeyStart = -1
        End If

        'Convert row to character array
        newbuff = RowToKeyBuff(DataValue, IndexNum)

        'Confirm the key length is not too long
        If newbuff.Length > Me._HdrStc.NodeDataLen(IndexNum) Then Return ("Sum of Lengths of key fields is greater than the maximum allowed.")

        ' The first key in an empty index becomes the black root, and no rebalancing is needed.
        If Me._root(IndexNum) Is Nothing Then
            SetRoot(Me.CreateNode(IndexNum, newbuff, KeyStart, dRBA, Nothing), IndexNum)
            Me._root(IndexNum).Color = _black
            Return ("")
        End If

        ' The new key is wrapped once as an ISAMKey so that the walk below can compare it with
        ' each node's key.
        NewKeyVal = New ISAMKey(Me, IndexNum, newbuff, KeyStart)
        parentNode = Me._root(IndexNum)
        Y = Me._root(IndexNum)
        ' The walk stops on an equal key or when Y reaches a sentinel; parentNode is left as the node
        ' the new key is hung under.
        Do While parentNode.KeyValue <> NewKeyVal AndAlso Not Y.Sentinial
            parentNode = Y
            If Y.KeyValue < NewKeyVal Then
                Y = Y.Right
            Else
                Y = Y.Left
            End If
        Loop
        ' The new node is created with parentNode as its parent. It is then hung on the side the
        ' key comparison picks; when the keys are equal, that is the left side.
        X = Me.CreateNode(IndexNum, newbuff, KeyStart, dRBA, parentNode)

        If parentNode.KeyValue < NewKeyVal Then
            parentNode.Right = X
        Else
            parentNode.Left = X
        End If
        ' A new node under a red parent breaks the red rule, and InsertCase1 restores it.
        Me.InsertCase1(X, IndexNum)
        Return ("")
    End Function
#End Region

#Region "DeleteNode"
    ''' <summary>
    ''' Removes node n from an index tree. A node with two real children first trades places with
    ''' its in-order predecessor, which has no right child, so the node actually removed always has
    ''' at most one real child. Callers see any failure as a plain Exception that carries only the
    ''' message.
    ''' </summary>
    Private Sub DeleteNode(ByRef n As ISAMNode, ByVal IndexNum As Integer)
        Dim errstr As String
        Dim newKeyNode As ISAMNode
        Dim dHold As Long
        Dim DHdr As DataHdrRec

        errstr = ""
        Try
            If n.Left.Sentinial Or n.Right.Sentinial Then
                'No predecessor swap needed.
                DeleteOneChild(n, IndexNum)
            Else
                'Find Predecessor - rightmost node of my left child tree.
                newKeyNode = n.Left
                Do While Not (newKeyNode.Right.Sentinial)
                    newKeyNode = newKeyNode.Right
                Loop

                'Swap current node data pointers so the node with record data can be deleted.
                dHold = n.DataRBA
                n.DataRBA = newKeyNode.DataRBA
                newKeyNode.DataRBA = dHold

                'Copy predecessor's key value to this node.
                n.KeyValue = newKeyNode.KeyValue

                'Set back pointer in new data node to point to this node which is what will remain.
                DHdr = Me.ReadDataHdr(n.DataRBA)
                DHdr.NodeRBA(IndexNum) = n.RBA
                Me.WriteDataHdr(n.DataRBA, DHdr)

                'Now delete predecessor.
                DeleteOneChild(newKeyNode, IndexNum)
            End If
        Catch ex As Exception
            errstr = ex.Message
        End Try
        If errstr <> "" Then Throw New Exception(errstr)
    End Sub

    ''' <summary>
    ''' Unlinks n, which must have at least one sentinel child, and puts its only real child (or a
    ''' sentinel) in its place. Removing a black node takes one black from every path through it.
    ''' </summary>
    Private Sub DeleteOneChild(ByRef n As ISAMNode, ByVal IndexNum As Integer)
        Dim child As ISAMNode
        ' If the right side is a sentinel, the left child moves up, even when that is also a
        ' sentinel. Otherwise the right child moves up.
        child = IIf(IsLeaf(n.Right), n.Left, n.Right)
        Me.ReplaceNode(n, child, IndexNum)
        If n.Color = _black Then
            ' A red child recolored black makes up the lost black. A black child, including a
            ' sentinel, needs the full DeleteCase fix-up, starting from the child's new position.
            If child.Color = _red Then
                child.Color = _black
            Else
                Me.DeleteCase1(child, IndexNum)
            End If
        End If

        'Clean Up
        Dim nodeRBA As Long
        ' The node RBA is read before ReleaseBuff runs, and that value is passed to
        ' PutDskNodeToAvail so the disk slot can be reused.
        nodeRBA = n.RBA
        Me.ReleaseBuff(n.RBA, IndexNum)
        Me.PutDskNodeToAvail(nodeRBA, IndexNum)

        ' n is ByRef, so the caller's reference is cleared too.
        n = Nothing
    End Sub

    ''' <summary>
    ''' Puts child into n's place under n's parent. child's Parent is set even when child is a
    ''' sentinel, because the delete fix-up reads the sentinel's parent and sibling.
    ''' </summary>
    Private Sub ReplaceNode(ByVal n As ISAMNode, ByVal child As ISAMNode, ByVal IndexNum As Integer)
        child.Parent = n.Parent
        If n.Parent Is Nothing Then
            'New Root
            If child.Sentinial Then
                Me.SetRoot(Nothing, IndexNum)
            Else
                Me.SetRoot(child, IndexNum)
            End If
        Else
            If SameNode(n.Parent.Left, n) Then
                n.Parent.Left = child
            Else
                n.Parent.Right = child
            End If
        End If
    End Sub
#End Region

#Region "Tree building in memory"
    Private Function IsLeaf(ByVal n As ISAMNode) As Boolean
        Return n.Sentinial
    End Function

    ''' <summary>
    ''' Every Left, Right or Parent get builds a new wrapper, so nodes are the same when their RBAs
    ''' are. Nothing equals only Nothing; sentinels all have RBA 0, so two sentinels are the same
    ''' leaf.
    ''' </summary>
    Private Function SameNode(ByVal x1 As ISAMNode, ByVal x2 As ISAMNode) As Boolean
        If x1 Is Nothing OrElse x2 Is Nothing Then Return x1 Is x2
        Return x1.RBA = x2.RBA
    End Function

    ''' <summary>
    ''' Same test for the RRN segment tree, whose sentinel has RBA -1.
    ''' </summary>
    Private Function SameNode(ByVal x1 As RRNSegNode, ByVal x2 As RRNSegNode) As Boolean
        If x1 Is Nothing OrElse x2 Is Nothing Then Return x1 Is x2
        Return x1.RBA = x2.RBA
    End Function

    ''' <summary>
    ''' Left rotation at x. x's right child y moves up into x's place, y's left subtree becomes x's
    ''' right subtree, and x becomes y's left child. Key order is kept, and the root is moved
    ''' through SetRoot when x was the root.
    ''' </summary>
    Private Sub RotateLeft(ByVal x As ISAMNode, ByVal IndexNum As Integer)
        Dim y As ISAMNode

        y = x.Right
        x.Right = y.Left
        If Not y.Left Is Nothing Then y.Left.Parent = x
        If Not y Is Nothing Then y.Parent = x.Parent
        If Not x.Parent Is Nothing Then
            ' The parent's links yield fresh wrappers, so SameNode by RBA decides which side of
            ' the parent x was on.
            If SameNode(x, x.Parent.Left) Then
                x.Parent.Left = y
            Else
                x.Parent.Right = y
            End If
        Else
            Me.SetRoot(y, IndexNum)
        End If
        y.Left = x
        If Not x Is Nothing Then x.Parent = y
    End Sub

    ''' <summary>
    ''' Mirror of RotateLeft. x's left child y moves up, y's right subtree becomes x's left subtree,
    ''' and x becomes y's right child.
    ''' </summary>
    Private Sub RotateRight(ByVal x As ISAMNode, ByVal IndexNum As Integer)
        Dim y As ISAMNode

        y = x.Left
        x.Left = y.Right
        If Not y.Right Is Nothing Then y.Right.Parent = x
        If Not y Is Nothing Then y.Parent = x.Parent
        If Not x.Parent Is Nothing Then
            If SameNode(x, x.Parent.Right) Then
                x.Parent.Right = y
            Else
                x.Parent.Left = y
            End If
        Else
            Me.SetRoot(y, IndexNum)
        End If
        y.Right = x
        If Not x Is Nothing Then x.Parent = y
    End Sub

    ''' <summary>
    ''' The delete fix-up starts here with n one black short. If n is the root, the whole tree lost
    ''' one black evenly, so nothing is left to do.
    ''' </summary>
    Private Sub DeleteCase1(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        ' Case 1: N is the new root.
        If n.Parent Is Nothing Then Exit Sub
        Me.DeleteCase2(n, IndexNum)
    End Sub

    Private Sub DeleteCase2(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        ' Case 2: S is red. 
        ' As this is a transformation for each of the remaining cases I won't bother with them.
        ' Suffice to say the code works recursively  

        Dim s As ISAMNode
        s = Me.Sibling(n)

        ' A red sibling is recolored, and the parent is rotated toward n. n then has a black
        ' sibling, which the later cases need.
        If s.Color = _red Then
            n.Parent.Color = _red
            s.Color = _black
            If (SameNode(n, n.Parent.Left)) Then
                Me.RotateLeft(n.Parent, IndexNum)
            Else
                Me.RotateRight(n.Parent, IndexNum)
            End If
        End If
        Me.DeleteCase3(n, IndexNum)
    End Sub

    Private Sub DeleteCase3(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim s As ISAMNode
        s = Me.Sibling(n)

        ' When parent, sibling and both nephews are all black, coloring the sibling red evens the
        ' two sides. The parent's subtree is still one black short, so the fix-up repeats from the
        ' parent.
        If (n.Parent.Color = _black _
            AndAlso s.Color = _black _
            AndAlso s.Left.Color = _black _
            AndAlso s.Right.Color = _black) Then
            s.Color = _red
            Me.DeleteCase1(n.Parent, IndexNum)
        Else
            Me.DeleteCase4(n, IndexNum)
        End If
    End Sub

    Private Sub DeleteCase4(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim s As ISAMNode

        s = Me.Sibling(n)

        ' With a red parent and black sibling and nephews, swapping the parent and sibling colors
        ' puts back n's missing black. No rotation is needed, and the fix-up ends here.
        If n.Parent.Color = _red _
            AndAlso s.Color = _black _
            AndAlso s.Left.Color = _black _
            AndAlso s.Right.Color = _black Then
            s.Color = _red
            n.Parent.Color = _black
        Else
            Me.DeleteCase5(n, IndexNum)
        End If
    End Sub

    Private Sub DeleteCase5(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim s As ISAMNode

        s = Me.Sibling(n)
        ' If the nephew nearer to n is red and the far one is black, a rotation at the sibling
        ' makes the far nephew red. Case 6 needs that shape.
        If SameNode(n, n.Parent.Left) _
            AndAlso s.Color = _black _
            AndAlso s.Left.Color = _red _
            AndAlso s.Right.Color = _black Then
            s.Color = _red
            s.Left.Color = _black
            Me.RotateRight(s, IndexNum)
        ElseIf SameNode(n, n.Parent.Right) _
            AndAlso s.Color = _black _
            AndAlso s.Right.Color = _red _
            AndAlso s.Left.Color = _black Then
            s.Color = _red
            s.Right.Color = _black
            Me.RotateLeft(s, IndexNum)
        End If
        Me.DeleteCase6(n, IndexNum)
    End Sub

    ''' <summary>
    ''' Final delete case. The sibling takes the parent's color, the parent and the far nephew turn
    ''' black, and a rotation at the parent toward n adds the missing black on n's side.
    ''' </summary>
    Private Sub DeleteCase6(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim s As ISAMNode

        s = Me.Sibling(n)

        s.Color = n.Parent.Color
        n.Parent.Color = _black

        If SameNode(n, n.Parent.Left) Then
            s.Right.Color = _black
            Me.RotateLeft(n.Parent, IndexNum)
        Else
            s.Left.Color = _black
            Me.RotateRight(n.Parent, IndexNum)
        End If
    End Sub

    ''' <summary>
    ''' The insert fix-up starts here with a red node n. A root is made black, which adds one black
    ''' to every path evenly.
    ''' </summary>
    Private Sub InsertCase1(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        'if we are the new root are black
        If n.Parent Is Nothing Then
            n.Color = _black
            Exit Sub
        End If
        Me.InsertCase2(n, IndexNum)
    End Sub

    Private Sub InsertCase2(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        ' if our parent is black then we are done
        If n.Parent.Color = _black Then Exit Sub
        Me.InsertCase3(n, IndexNum)
    End Sub

    ''' <summary>
    ''' The uncle is Nothing when there is no grandparent. In that case the rotation cases run
    ''' instead of the recoloring.
    ''' </summary>
    Private Sub InsertCase3(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim u As ISAMNode
        Dim g As ISAMNode

        ' if both our parent and uncle are red then we become black, they become
        ' black for any black path that went through us
        ' and the grandparent becomes a bit more red as it passes on the buck

        u = Me.Uncle(n)
        If Not u Is Nothing AndAlso u.Color = _red Then
            n.Parent.Color = _black
            u.Color = _black
            g = Me.GrandParent(n)
            g.Color = _red
            ' The grandparent has just turned red, so it may now sit under a red parent. The check
            ' repeats from it, and this can climb as far as the root.
            Me.InsertCase1(g, IndexNum)
        Else
            Me.InsertCase4(n, IndexNum)
        End If
    End Sub

    ''' <summary>
    ''' If n is an inner grandchild (right of a left child, or left of a right child), a rotation at
    ''' the parent makes it an outer one. n is then moved to the old parent, which is now the lower
    ''' red node.
    ''' </summary>
    Private Sub InsertCase4(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim g As ISAMNode

        g = Me.GrandParent(n)
        If SameNode(n, n.Parent.Right) AndAlso SameNode(n.Parent, g.Left) Then
            Me.RotateLeft(n.Parent, IndexNum)
            n = n.Left
        ElseIf SameNode(n, n.Parent.Left) AndAlso SameNode(n.Parent, g.Right) Then
            Me.RotateRight(n.Parent, IndexNum)
            n = n.Right
        End If
        Me.InsertCase5(n, IndexNum)
    End Sub

    ''' <summary>
    ''' Final insert case. The parent turns black and the grandparent red, and a rotation at the
    ''' grandparent lifts the parent into its place. The red run is gone, and black heights stay the
    ''' same.
    ''' </summary>
    Private Sub InsertCase5(ByVal n As ISAMNode, ByVal IndexNum As Integer)
        Dim g As ISAMNode

        g = Me.GrandParent(n)
        n.Parent.Color = _black
        g.Color = _red
        If (SameNode(n, n.Parent.Left) AndAlso SameNode(n.Parent, g.Left)) Then
            Me.RotateRight(g, IndexNum)
        Else
            Me.RotateLeft(g, IndexNum)
        End If
    End Sub

    Private Function GrandParent(ByVal n As ISAMNode) As ISAMNode
        If n Is Nothing OrElse n.Parent Is Nothing Then Return Nothing

        Return n.Parent.Parent
    End Function

    ''' <summary>
    ''' Returns the other child of the grandparent, or Nothing when n has no grandparent.
    ''' </summary>
    Private Function Uncle(ByVal n As ISAMNode) As ISAMNode
        Dim g As ISAMNode

        g = Me.GrandParent(n)
        If g Is Nothing Then Return Nothing
        If SameNode(n.Parent, g.Left) Then Return g.Right
        Return g.Left
    End Function

    ''' <summary>
    ''' n must have a parent; the root has no sibling.
    ''' </summary>
    Private Function Sibling(ByVal n As ISAMNode) As ISAMNode
        If SameNode(n, n.Parent.Left) Then Return n.Parent.Right
        Return n.Parent.Left
    End Function

    ''' <summary>
    ''' The same insert fix-up as InsertCase1 through InsertCase5, applied to the RRN segment tree.
    ''' Its root is set through SetRRNRoot, and the routines take no index number.
    ''' </summary>
    Private Sub InsertCase1RRN(ByVal n As RRNSegNode)

        If n.Parent Is Nothing Then
            n.Color = _black
            Exit Sub
        End If
        Me.InsertCase2RRN(n)
    End Sub

    Private Sub InsertCase2RRN(ByVal n As RRNSegNode)

        If n.Parent.Color = _black Then Exit Sub
        Me.InsertCase3RRN(n)
    End Sub

    Private Sub InsertCase3RRN(ByVal n As RRNSegNode)
        Dim u As RRNSegNode
        Dim g As RRNSegNode

        u = Me.UncleRRN(n)
        If Not u Is Nothing AndAlso u.Color = _red Then
            n.Parent.Color = _black
            u.Color = _black
            g = Me.GrandParentRRN(n)
            g.Color = _red
            Me.InsertCase1RRN(g)
        Else
            Me.InsertCase4RRN(n)
        End If
    End Sub

    ''' <summary>
    ''' Inner grandchildren are first rotated into the outer position, as in InsertCase4.
    ''' </summary>
    Private Sub InsertCase4RRN(ByVal n As RRNSegNode)
        Dim g As RRNSegNode

        g = Me.GrandParentRRN(n)
        If SameNode(n, n.Parent.Right) AndAlso SameNode(n.Parent, g.Left) Then
            Me.RotateLeftRRN(n.Parent)
            n = n.Left
        ElseIf SameNode(n, n.Parent.Left) AndAlso SameNode(n.Parent, g.Right) Then
            Me.RotateRightRRN(n.Parent)
            n = n.Right
        End If
        Me.InsertCase5RRN(n)
    End Sub

    Private Sub InsertCase5RRN(ByVal n As RRNSegNode)
        Dim g As RRNSegNode

        g = Me.GrandParentRRN(n)
        n.Parent.Color = _black
        g.Color = _red
        If SameNode(n, n.Parent.Left) AndAlso SameNode(n.Parent, g.Left) Then
            Me.RotateRightRRN(g)
        Else
            Me.RotateLeftRRN(g)
        End If
    End Sub

    Private Function GrandParentRRN(ByVal n As RRNSegNode) As RRNSegNode
        If Not n Is Nothing AndAlso Not n.Parent Is Nothing Then
            Return n.Parent.Parent
        Else
            Return Nothing
        End If
    End Function

    Private Function UncleRRN(ByVal n As RRNSegNode) As RRNSegNode
        Dim g As RRNSegNode

        g = Me.GrandParentRRN(n)
        If g Is Nothing Then
            Return Nothing
        End If
        If SameNode(n.Parent, g.Left) Then
            Return g.Right
        Else
            Return g.Left
        End If
    End Function

    Private Function SiblingRRN(ByVal n As RRNSegNode) As RRNSegNode
        If SameNode(n, n.Parent.Left) Then
            Return n.Parent.Right
        Else
            Return n.Parent.Left
        End If
    End Function

    ''' <summary>
    ''' Left rotation for the RRN segment tree. The links are moved in the same order as in
    ''' RotateLeft.
    ''' </summary>
    Private Sub RotateLeftRRN(ByVal x As RRNSegNode)

        Dim y As RRNSegNode

        y = x.Right
        x.Right = y.Left
        If Not y.Left Is Nothing Then y.Left.Parent = x
        If Not y Is Nothing Then y.Parent = x.Parent
        If Not x.Parent Is Nothing Then
            If SameNode(x, x.Parent.Left) Then
                x.Parent.Left = y
            Else
                x.Parent.Right = y
            End If
        Else
            Me.SetRRNRoot(y)
        End If
        y.Left = x
        If Not x Is Nothing Then x.Parent = y

    End Sub

    ''' <summary>
    ''' Right rotation for the RRN segment tree. When x was the root, y becomes the new root through
    ''' SetRRNRoot.
    ''' </summary>
    Private Sub RotateRightRRN(ByVal x As RRNSegNode)

        Dim y As RRNSegNode

        y = x.Left
        x.Left = y.Right
        If Not y.Right Is Nothing Then y.Right.Parent = x
        If Not y Is Nothing Then y.Parent = x.Parent
        If Not x.Parent Is Nothing Then
            If SameNode(x, x.Parent.Right) Then
                x.Parent.Right = y
            Else
                x.Parent.Left = y
            End If
        Else
            Me.SetRRNRoot(y)
        End If
        y.Right = x
        If Not x Is Nothing Then x.Parent = y

    End Sub

#End Region

End Class
