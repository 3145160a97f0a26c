''' <summary>
''' Confirms that each Pro-only read or positioning call fails without throwing and sets
''' Status.ErrStr to a fixed "Method X" refusal. Verify and Reorg return that refusal as their only
''' array element. The timeout and wait-interval setters instead throw an Exception whose Message is
''' a "Feature X" refusal.
''' </summary>
Public Class EditionTests

    ''' <summary>
    ''' Kind and name make up the exact refusal text, so each dictionary key below must equal the
    ''' member name the library reports.
    ''' </summary>
    Private Shared Function StdMessage(ByVal kind As String, ByVal name As String) As String
        Return kind & " " & name & " is not supported in the Standard IXTADOR edition."
    End Function

    <Fact>
    Public Sub StandardEditionRefusesProOnlyCalls()
        Dim f As ISAMFile = OpenNew()
        AddRow(f, 1)
        Dim r As DataRow = f.NewRow
        Dim reads As New Dictionary(Of String, Action) From {
            {"GetNextSeq", Sub() f.GetNextSeq(r)},
            {"GetPrevSeq", Sub() f.GetPrevSeq(r)},
            {"GetFirstSeq", Sub() f.GetFirstSeq(r)},
            {"GetLastSeq", Sub() f.GetLastSeq(r)},
            {"GetRRN", Sub() f.GetRRN(1, r)},
            {"SetFilePos", Sub() f.SetFilePos(ISAMBE.EOF)},
            {"Clear", Sub() f.Clear()},
            {"EditData", Sub() f.EditData()}}
        For Each item In reads
            item.Value.Invoke()
            Assert.False(f.Status.OK, item.Key)
            Assert.Equal(StdMessage("Method", item.Key), f.Status.ErrStr)
        Next
        ' The overload taking a relation and a row is refused under the same name as the EOF
        ' overload.
        f.SetFilePos(ISAMPosRel.GT, r)
        Assert.Equal(StdMessage("Method", "SetFilePos"), f.Status.ErrStr)
        Assert.Equal({StdMessage("Method", "Verify")}, f.Verify(False))
        Dim fileName As String = f.FileName
        f.Close()
        ' Reorg works from a file name, so it is called on a new, unopened ISAMFile after the
        ' original is closed.
        Assert.Equal({StdMessage("Method", "Reorg")}, New ISAMFile().Reorg(fileName))

        Dim setters As New Dictionary(Of String, Action) From {
            {"OpenTimeOut", Sub() f.OpenTimeOut = 1000},
            {"RecordTimeOut", Sub() f.RecordTimeOut = 1000},
            {"LockWaitInterval", Sub() f.LockWaitInterval = 100}}
        For Each item In setters
            Assert.Equal(StdMessage("Feature", item.Key), Assert.Throws(Of Exception)(item.Value).Message)
        Next
    End Sub

End Class
