''' <summary>
''' Checks Add on one fresh file. Each accepted row reports its record number in Status.RRN. A
''' repeated key gives ErrNum 2 and DupKey. A DBNull column is refused. The edition stops at 1000
''' records.
''' </summary>
Public Class AddTests

    <Fact>
    Public Sub AddReportsRRNAndRefusesDuplicatesNullsAndRowsPastTheLimit()
        Dim f As ISAMFile = OpenNew()
        For id As Integer = 1 To 3
            AddRow(f, id)
            ' The RRNs here follow insertion order from 1, so the loop counter is the expected
            ' RRN.
            Assert.Equal(CLng(id), f.Status.RRN)
        Next

        Dim r As DataRow = f.NewRow
        r("Id") = 2
        r("Name") = "again"
        f.Add(r)
        Assert.False(f.Status.OK)
        Assert.Equal(2, f.Status.ErrNum)
        Assert.True(f.Status.DupKey)

        r("Id") = 4
        r("Name") = DBNull.Value
        f.Add(r)
        Assert.False(f.Status.OK)
        Assert.Contains("Value cannot be DBNull.", f.Status.ErrStr)
        Assert.Equal(3L, f.NumRecords)

        ' Ids 4 through 1000 fill the file to exactly its 1000-record limit.
        For id As Integer = 4 To 1000
            AddRow(f, id)
        Next
        r("Id") = 1001
        r("Name") = "over"
        f.Add(r)
        Assert.False(f.Status.OK)
        Assert.Equal("Feature Records > 1000 is not supported in the Standard IXTADOR edition.", f.Status.ErrStr)
        Assert.Equal(1000L, f.NumRecords)
        f.Close()
    End Sub

End Class
