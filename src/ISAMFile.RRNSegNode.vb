' Represents one node of a linked structure of RRNNodeRec records stored in the file, addressed by
' its RBA. Nothing is cached: each getter reads the record through ReadRRNNode and each setter
' reads it, changes one field and writes it back through WriteRRNNode. Left, Right and Parent are
' stored as RBAs with -1 meaning no link, and an object whose RBA is -1 is a sentinel with no
' record behind it. File errors are rethrown as new exceptions that name the RBA and keep only the
' original message.
Partial Public Class ISAMFile
    Partial Private Class RRNSegNode
        ''' <summary>
        ''' Position of this node's record in the file; -1 marks the sentinel.
        ''' </summary>
        Friend RBA As Int64
        Private _file As ISAMFile
        ''' <summary>
        ''' Parent RBA as given at construction or by the last Parent set; for the sentinel it is
        ''' the only place a parent is kept.
        ''' </summary>
        Private _parentRBA As Int64
        ''' <summary>
        ''' Wraps an existing record without reading it.
        ''' </summary>
        Public Sub New(inFile As ISAMFile, inRBA As Int64, inParentRBA As Int64)
            _file = inFile
            RBA = inRBA
            _parentRBA = inParentRBA
        End Sub
        Public Sub New(inFile As ISAMFile, inRec As RRNNodeRec)
            _file = inFile
            ' A new node is appended at the current length of _fs, so its RBA is the old end of
            ' the file.
            RBA = _file._fs.Length
            Try
                _file.WriteRRNNode(RBA, inRec)
            Catch ex As Exception
                Throw New Exception("Error writing RRNSeg Node at RBA " & RBA & ":" & ex.Message)
            End Try
        End Sub

        Public Property Left As RRNSegNode
            Get
                ' Every get builds a new RRNSegNode, so two reads of the same link are different
                ' objects; compare RBA to test identity.
                If RBA = -1 Then
                    Return Nothing
                End If
                Try
                    Dim R As RRNNodeRec = _file.ReadRRNNode(RBA)
                    If R.LeftRBA = -1 Then
                        Return Nothing
                    End If
                    Return New RRNSegNode(_file, R.LeftRBA, RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Get
            Set(value As RRNSegNode)
                ' Setters throw for the sentinel because it has no record to write; Parent is the
                ' one setter that instead keeps the value in memory.
                If RBA = -1 Then
                    Throw New Exception("Cannot set the property for a Sentenial Node.")
                End If
                Dim R As RRNNodeRec
                Try
                    R = _file.ReadRRNNode(RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
                ' Nothing clears the link by storing -1. Only this record changes, so the child's
                ' own Parent must be set separately.
                If value Is Nothing Then
                    R.LeftRBA = -1
                Else
                    R.LeftRBA = value.RBA
                End If
                Try
                    _file.WriteRRNNode(RBA, R)
                Catch ex As Exception
                    Throw New Exception("Error writing RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Set
        End Property

        Public Property Right As RRNSegNode
            Get
                ' Reads and builds nodes the same way as Left, using RightRBA.
                If RBA = -1 Then
                    Return Nothing
                End If
                Try
                    Dim R As RRNNodeRec = _file.ReadRRNNode(RBA)
                    If R.RightRBA = -1 Then
                        Return Nothing
                    End If
                    Return New RRNSegNode(_file, R.RightRBA, RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Get
            Set(value As RRNSegNode)
                If RBA = -1 Then
                    Throw New Exception("Cannot set the property for a Sentenial Node.")
                End If
                Dim R As RRNNodeRec
                Try
                    R = _file.ReadRRNNode(RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
                If value Is Nothing Then
                    R.RightRBA = -1
                Else
                    R.RightRBA = value.RBA
                End If
                Try
                    _file.WriteRRNNode(RBA, R)
                Catch ex As Exception
                    Throw New Exception("Error writing RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Set
        End Property

        Public Property Parent As RRNSegNode
            Get
                If RBA = -1 Then
                    Return Nothing
                End If
                Try
                    Dim R As RRNNodeRec = _file.ReadRRNNode(RBA)
                    Dim pParent As Int64

                    ' The parent's record is also read to get the grandparent RBA, so the returned
                    ' node carries its own parent.
                    If R.ParentRBA <> -1 Then
                        Dim R1 As RRNNodeRec = _file.ReadRRNNode(R.ParentRBA)
                        pParent = R1.ParentRBA
                    Else
                        pParent = -1
                    End If

                    ' A root, with ParentRBA -1, returns Nothing only after the lookup above.
                    If R.ParentRBA = -1 Then
                        Return Nothing
                    End If
                    Return New RRNSegNode(_file, R.ParentRBA, pParent)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Get
            Set(value As RRNSegNode)
                ' The sentinel has no record, so its parent is kept only in _parentRBA and nothing
                ' is written.
                If RBA = -1 Then
                    If value Is Nothing Then
                        _parentRBA = -1
                    Else
                        _parentRBA = value.RBA
                    End If
                    Exit Property
                End If
                Dim R As RRNNodeRec
                Try
                    R = _file.ReadRRNNode(RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
                If value Is Nothing Then
                    R.ParentRBA = -1
                    ' The record and _parentRBA are updated together so this object agrees with
                    ' the file.
                    _parentRBA = -1
                Else
                    R.ParentRBA = value.RBA
                    _parentRBA = value.RBA
                End If
                Try
                    _file.WriteRRNNode(RBA, R)
                Catch ex As Exception
                    Throw New Exception("Error writing RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Set
        End Property

        Public ReadOnly Property Sentinial As Boolean
            Get
                If RBA = -1 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property FirstRRN As Int64
            Get
                ' Nothing converts to 0 for Int64, so the sentinel reports FirstRRN 0; Color
                ' behaves the same way.
                If RBA = -1 Then
                    Return Nothing
                End If

                Try
                    Dim R As RRNNodeRec = _file.ReadRRNNode(RBA)
                    Return R.FirstRRN
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Get
        End Property

        Public Property Color As Int32
            Get
                If RBA = -1 Then
                    Return Nothing
                End If
                Try
                    Dim R As RRNNodeRec = _file.ReadRRNNode(RBA)
                    Return R.Color
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Get
            Set(value As Int32)
                If RBA = -1 Then
                    Throw New Exception("Cannot set the property for a Sentenial Node.")
                End If
                Dim R As RRNNodeRec
                Try
                    R = _file.ReadRRNNode(RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
                R.Color = value
                Try
                    _file.WriteRRNNode(RBA, R)
                Catch ex As Exception
                    Throw New Exception("Error writing RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Set
        End Property

        Public Property RRN As Int64()
            Get
                If RBA = -1 Then
                    Return Nothing
                End If
                Try
                    Dim R As RRNNodeRec = _file.ReadRRNNode(RBA)
                    Return R.RRN
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Get
            Set(value As Int64())
                If RBA = -1 Then
                    Throw New Exception("Cannot set the property for a Sentenial Node.")
                End If
                Dim R As RRNNodeRec
                Try
                    R = _file.ReadRRNNode(RBA)
                Catch ex As Exception
                    Throw New Exception("Error reading RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
                ' The whole array is replaced in the record and written back in one step.
                R.RRN = value
                Try
                    _file.WriteRRNNode(RBA, R)
                Catch ex As Exception
                    Throw New Exception("Error writing RRNSeg Node at RBA " & RBA & ":" & ex.Message)
                End Try
            End Set
        End Property
    End Class
End Class
