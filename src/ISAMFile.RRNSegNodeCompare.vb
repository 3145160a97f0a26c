' Defines the six comparison operators for segment nodes, each delegating to one shared Comp
' routine. Comp returns 0 for equal, 1 when the first node ranks higher and 2 when the second
' does. Nothing ranks below every node. A sentinel node ranks below any non-sentinel node. Two
' non-sentinel nodes are ordered by FirstRRN.
Imports System
#Region "ISAMFILE"
Partial Public Class ISAMFile

#Region "Segment Nodes"

    Partial Private Class RRNSegNode

        ''' <summary>
        ''' Less-than is coded as 2, not -1, so results must be matched against the codes as the
        ''' operators do, never tested by sign.
        ''' </summary>
        Private Shared Function Comp(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Integer
            If x1 Is Nothing And x2 Is Nothing Then
                Return 0
            ElseIf Not x1 Is Nothing And x2 Is Nothing Then
                Return 1
            ElseIf x1 Is Nothing And Not x2 Is Nothing Then
                Return 2
            End If
            ' Two sentinels compare equal whatever their FirstRRN values.
            If x1.Sentinial And x2.Sentinial Then
                Return 0
            ElseIf Not x1.Sentinial And x2.Sentinial Then
                Return 1
            ElseIf x1.Sentinial And Not x2.Sentinial Then
                Return 2
            End If
            ' Example: FirstRRN 10 against 7 gives 1, so x1 > x2 is True and x1 <= x2 is False.
            If x1.FirstRRN > x2.FirstRRN Then
                Return 1
            ElseIf x1.FirstRRN < x2.FirstRRN Then
                Return 2
            End If
            Return 0
        End Function
        Public Shared Operator =(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Boolean
            ' Comp checks for Nothing first, so Nothing operands never reach a member access, and
            ' two Nothing operands are equal.
            Select Case Comp(x1, x2)
                Case 0
                    Return True
                Case 1, 2
                    Return False
            End Select
        End Operator

        Public Shared Operator <>(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Boolean
            Select Case Comp(x1, x2)
                Case 0
                    Return False
                Case 1, 2
                    Return True
            End Select
        End Operator

        Public Shared Operator >(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Boolean
            Select Case Comp(x1, x2)
                Case 0, 2
                    Return False
                Case 1
                    Return True
            End Select
        End Operator
        Public Shared Operator <(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Boolean
            Select Case Comp(x1, x2)
                Case 0, 1
                    Return False
                Case 2
                    Return True
            End Select
        End Operator

        ''' <summary>
        ''' This operator is the complement of &lt;, just as &lt;= is the complement of &gt;, so
        ''' each pair gives opposite answers for the same operands.
        ''' </summary>
        Public Shared Operator >=(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Boolean
            Select Case Comp(x1, x2)
                Case 0, 1
                    Return True
                Case 2
                    Return False
            End Select
        End Operator

        Public Shared Operator <=(ByVal x1 As RRNSegNode, _
                                ByVal x2 As RRNSegNode) As Boolean
            Select Case Comp(x1, x2)
                Case 0, 2
                    Return True
                Case 1
                    Return False
            End Select
        End Operator
    End Class


#End Region

End Class
#End Region
