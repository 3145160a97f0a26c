''' <summary>
''' Exercises single-record operations on small files built by the helpers. GetKey fills the row or
''' reports NotFound with ErrNum 5. ReWrite and Delete succeed only on a record last read with
''' ISAMRecLock.Yes, and otherwise set NoRecRead with ErrNum 4. After key moves and refusals,
''' ReadIds and CheckTree confirm the index order and tree shape.
''' </summary>
Public Class RecordTests

    ''' <summary>
    ''' Locks by default because ReWrite and Delete need a locked current record; lookups pass No.
    ''' The row returns whatever GetKey left in it, so callers check f.Status.
    ''' </summary>
    Private Shared Function FindRow(ByVal f As ISAMFile, ByVal id As Integer, Optional ByVal recLock As ISAMRecLock = ISAMRecLock.Yes) As DataRow
        Dim r As DataRow = f.NewRow
        r("Id") = id
        f.GetKey(r, recLock)
        Return r
    End Function

    <Fact>
    Public Sub GetKeyFillsTheRowOrReportsNotFound()
        Dim f As ISAMFile = OpenNew()
        AddRows(f, {5, 3, 8})
        Dim r As DataRow = FindRow(f, 8, ISAMRecLock.No)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Assert.Equal("n8", r("Name"))
        ' RRN is 3 because 8 was the third row added, after 5 and 3.
        Assert.Equal(3L, f.Status.RRN)

        FindRow(f, 4, ISAMRecLock.No)
        Assert.False(f.Status.OK)
        Assert.Equal(5, f.Status.ErrNum)
        Assert.True(f.Status.NotFound)
        f.Close()
    End Sub

    <Fact>
    Public Sub ReWriteNeedsALockedReadChangesValuesMovesKeysAndRefusesDuplicates()
        Dim f As ISAMFile = OpenNew()
        AddRows(f, {10, 20, 30, 40, 50})
        Dim r As DataRow = FindRow(f, 20, ISAMRecLock.No)
        r("Name") = "changed"
        ' The unlocked read leaves no record eligible for rewrite, so ReWrite is refused.
        f.ReWrite(r)
        Assert.Equal(4, f.Status.ErrNum)
        Assert.True(f.Status.NoRecRead)

        r = FindRow(f, 20)
        r("Name") = "changed"
        f.ReWrite(r)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Assert.Equal("changed", FindRow(f, 20, ISAMRecLock.No)("Name"))

        r = FindRow(f, 20)
        ' Changing the key field moves the record in the index, and its Name moves with it: 20
        ' becomes 45 and now sorts between 40 and 50.
        r("Id") = 45
        f.ReWrite(r)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Assert.Equal({10, 30, 40, 45, 50}, ReadIds(f))
        Assert.Equal("changed", FindRow(f, 45, ISAMRecLock.No)("Name"))
        r = FindRow(f, 40)
        r("Id") = 42
        f.ReWrite(r)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Assert.Equal("n40", FindRow(f, 42, ISAMRecLock.No)("Name"))

        r = FindRow(f, 10)
        r("Id") = 30
        ' 30 already exists, so the move is refused and 10 keeps its place, leaving five records
        ' in a valid tree.
        f.ReWrite(r)
        Assert.Equal(2, f.Status.ErrNum)
        Assert.True(f.Status.DupKey)
        Assert.Equal({10, 30, 42, 45, 50}, ReadIds(f))
        Assert.Equal(5, CheckTree(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub DeleteNeedsALockedReadAndTheEmptiedFileTakesNewRows()
        Dim f As ISAMFile = OpenNew()
        AddRows(f, {1, 2, 3})
        FindRow(f, 2, ISAMRecLock.No)
        f.Delete()
        Assert.Equal(4, f.Status.ErrNum)
        Assert.True(f.Status.NoRecRead)

        FindRow(f, 2)
        f.Delete()
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Assert.Equal({1, 3}, ReadIds(f))
        Assert.Equal(2L, f.NumRecords)

        ' Each Delete needs its own locked read first.
        For Each id As Integer In {1, 3}
            FindRow(f, id)
            f.Delete()
            Assert.True(f.Status.OK, f.Status.ErrStr)
        Next
        Assert.Equal(0L, f.NumRecords)
        Assert.Empty(ReadIds(f))
        ' Adding to the emptied file, out of order, checks that the index rebuilds from nothing.
        AddRow(f, 9)
        AddRow(f, 4)
        Assert.Equal({4, 9}, ReadIds(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub ReleaseDropsTheLockSoDeleteIsRefused()
        Dim f As ISAMFile = OpenNew()
        AddRow(f, 1)
        FindRow(f, 1)
        ' Release drops the lock FindRow took, so the Delete after it has no locked record and the
        ' count stays 1.
        f.Release()
        Assert.True(f.Status.OK, f.Status.ErrStr)
        f.Delete()
        Assert.True(f.Status.NoRecRead)
        Assert.Equal(1L, f.NumRecords)
        f.Close()
    End Sub

End Class
