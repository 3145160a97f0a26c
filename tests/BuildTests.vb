Public Class BuildTests

    <Fact>
    Public Sub CreateOpenAddGetKeyClose()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim fileName As String = Path.Combine(dir, "t.bDB")

        Dim tbl As New DataTable("T")
        ISAMFile.AddColumn(tbl, "Id", GetType(Integer))
        ISAMFile.AddColumn(tbl, "Name", GetType(String), 20)
        Dim idx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(idx, "ById")
        ISAMFile.AddIndexFld(idx, "Id")

        Dim f As New ISAMFile
        f.Create(fileName, tbl.NewRow, idx, New CreateAttrs)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        f.Open(fileName, ISAMAccess.ReadWrite, ISAMShare.None)
        Assert.True(f.Status.OK, f.Status.ErrStr)

        For Each id As Integer In {2, 1, 3}
            Dim r As DataRow = f.NewRow
            r("Id") = id
            r("Name") = "n" & id
            f.Add(r)
            Assert.True(f.Status.OK, f.Status.ErrStr)
        Next

        Dim k As DataRow = f.NewRow
        k("Id") = 3
        f.GetKey(k, ISAMRecLock.No)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Assert.Equal("n3", k("Name"))

        f.Close()
        Assert.True(f.Status.OK)
        Directory.Delete(dir, True)
    End Sub

End Class
