''' <summary>
''' Covers describing, creating and opening files. AddColumn and AddIndexFld build the DataTable and
''' IdxDesc that Create takes. Create and Open report existing or missing files and edition-only
''' options through Status.ErrStr rather than exceptions. Rows written by Add survive a close and a
''' read-only reopen. Decimal, Short and Long values come back intact, sorted by a two-field key.
''' </summary>
Public Class TableTests

    ''' <summary>
    ''' This is the shared tail of every edition refusal; each test prepends the kind and the
    ''' parameter, feature or type name.
    ''' </summary>
    Private Const StdEdition As String = " is not supported in the Standard IXTADOR edition."

    <Fact>
    Public Sub DescribeRefusesBadColumnsAndBuildsTheIndexDescription()
        Dim tbl As New DataTable("T")
        ' A blank name, a Double, and a String or Byte() given no length all throw, and the count
        ' check below shows no column was added.
        Assert.Throws(Of Exception)(Sub() ISAMFile.AddColumn(tbl, "  ", GetType(Integer)))
        Assert.Throws(Of Exception)(Sub() ISAMFile.AddColumn(tbl, "D", GetType(Double)))
        Assert.Throws(Of Exception)(Sub() ISAMFile.AddColumn(tbl, "S", GetType(String)))
        Assert.Throws(Of Exception)(Sub() ISAMFile.AddColumn(tbl, "B", GetType(Byte())))
        Assert.Equal(0, tbl.Columns.Count)
        ' The sixth positional argument sets the column default, which NewRow then fills in as 5.
        ISAMFile.AddColumn(tbl, "Qty", GetType(Integer), , , , 5)
        ' An empty-string default on a String column comes back as DBNull, per the assertion
        ' below.
        ISAMFile.AddColumn(tbl, "Code", GetType(String), 4, , , "")
        Assert.Equal(5, tbl.NewRow()("Qty"))
        Assert.Equal(DBNull.Value, tbl.Columns("Code").DefaultValue)

        Dim idx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(idx, "ByCode")
        ISAMFile.AddIndexFld(idx, "Code")
        ' IdxDesc holds no table, so a field name such as Seq is stored even though tbl has no
        ' such column.
        ISAMFile.AddIndexFld(idx, "Seq")
        Assert.Equal("ByCode", idx.Idx(0).Name)
        Assert.Equal({"Code", "Seq"}, idx.Idx(0).IndexFld.Select(Function(x) x.ColumnName).ToArray())
        ' A field added without an order is ascending, EAD.A.
        Assert.Equal(ISAMFile.EAD.A, idx.Idx(0).IndexFld(1).AscDsc)
    End Sub

    <Fact>
    Public Sub CreateRefusesAnExistingFileAndProFeatures()
        Dim fileName As String = CreateFile()
        Dim f As New ISAMFile
        ' The successful Open proves the file exists before Create is tried on the same name.
        f.Open(fileName, ISAMAccess.Read, ISAMShare.None)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        f.Close()

        Dim tbl As New DataTable("T")
        ISAMFile.AddColumn(tbl, "Id", GetType(Integer))
        Dim idx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(idx, "ById")
        ISAMFile.AddIndexFld(idx, "Id")
        f.Create(fileName, tbl.NewRow, idx, New CreateAttrs)
        Assert.Equal("File " & fileName & " already exists.", f.Status.ErrStr)

        Dim newName As String = TempFileName()
        Dim attrs As New CreateAttrs With {.Encryption = True}
        f.Create(newName, tbl.NewRow, idx, attrs)
        Assert.Equal("Parameter Encryption" & StdEdition, f.Status.ErrStr)
        attrs = New CreateAttrs With {.AppRelease = New Version(1, 2)}
        f.Create(newName, tbl.NewRow, idx, attrs)
        Assert.Equal("Parameter AppRelease" & StdEdition, f.Status.ErrStr)

        Dim twoIdx As ISAMFile.IdxDesc = idx
        ISAMFile.AddIndex(twoIdx, "Second")
        ISAMFile.AddIndexFld(twoIdx, "Id")
        f.Create(newName, tbl.NewRow, twoIdx, New CreateAttrs)
        Assert.Equal("Feature Mutiple Indicies" & StdEdition, f.Status.ErrStr)

        Dim dupIdx As New ISAMFile.IdxDesc
        ' The third argument asks for duplicate keys, and the refusal names the index by position,
        ' starting at 0.
        ISAMFile.AddIndex(dupIdx, "ById", True)
        ISAMFile.AddIndexFld(dupIdx, "Id")
        f.Create(newName, tbl.NewRow, dupIdx, New CreateAttrs)
        Assert.Equal("Index number 0, Feature Duplicate Keys" & StdEdition, f.Status.ErrStr)

        Dim descIdx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(descIdx, "ById")
        ' EAD.D asks for a descending field, and the refusal gives both the index position and the
        ' field position.
        ISAMFile.AddIndexFld(descIdx, "Id", ISAMFile.EAD.D)
        f.Create(newName, tbl.NewRow, descIdx, New CreateAttrs)
        Assert.Equal("Index number 0 Fld number 0, Feature Descending Key" & StdEdition, f.Status.ErrStr)

        ' DateTime is refused as a data type, and the File.Exists check confirms the refused
        ' Create left no file behind.
        ISAMFile.AddColumn(tbl, "When", GetType(DateTime))
        f.Create(newName, tbl.NewRow, idx, New CreateAttrs)
        Assert.Equal("Data Type DateTime" & StdEdition, f.Status.ErrStr)
        Assert.False(File.Exists(newName))
    End Sub

    <Fact>
    Public Sub OpenRefusesMissingFilesSecondOpensAndIndexNamesThenDescribesTheFile()
        Dim f As New ISAMFile
        Dim missing As String = TempFileName()
        ' A missing file is reported in ErrStr with its full path, not thrown.
        f.Open(missing, ISAMAccess.ReadWrite, ISAMShare.None)
        Assert.Equal("File " & missing & " not found.", f.Status.ErrStr)

        Dim fileName As String = CreateFile()
        ' Naming an index at Open is refused even when it is the file's only index.
        f.Open(fileName, ISAMAccess.ReadWrite, ISAMShare.None, "", "ById")
        Assert.Equal("Parameter Index" & StdEdition, f.Status.ErrStr)

        f.Open(fileName, ISAMAccess.ReadWrite, ISAMShare.None)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        AddRow(f, 7)
        ' The second Open is refused, and the first stays open, as the properties read below still
        ' describe it.
        f.Open(fileName, ISAMAccess.ReadWrite, ISAMShare.None)
        Assert.Equal("ISAMFile is already open.", f.Status.ErrStr)

        Assert.Equal(fileName, f.FileName)
        Assert.Equal(1L, f.NumRecords)
        Assert.Equal("ById", f.IndxDesc.Idx(0).Name)
        Assert.Equal("Id", f.IndxDesc.Idx(0).IndexFld(0).ColumnName)
        Assert.Equal(New Version(1, 0, 1101), f.DataRel)
        f.Close()
        Assert.True(f.Status.OK)
        Assert.False(f.IsOpen)
        Assert.Null(f.FileName)
    End Sub

    <Fact>
    Public Sub RowsPersistAcrossCloseAndAReadOnlyOpen()
        Dim f As ISAMFile = OpenNew()
        ' Fifty distinct Ids added out of order must read back sorted, which exercises rebalancing
        ' as well as persistence.
        Dim ids As List(Of Integer) = Scrambled(50)
        AddRows(f, ids)
        Dim fileName As String = f.FileName
        f.Close()

        Dim g As New ISAMFile
        g.Open(fileName, ISAMAccess.Read, ISAMShare.None)
        Assert.True(g.Status.OK, g.Status.ErrStr)
        ids.Sort()
        Assert.Equal(ids, ReadIds(g))
        Dim r As DataRow = g.NewRow
        r("Id") = ids(3)
        g.GetKey(r)
        Assert.Equal("n" & ids(3), r("Name"))
        g.Close()
    End Sub

    <Fact>
    Public Sub ShortLongAndDecimalColumnsKeepValuesAndTwoFieldKeyOrder()
        Dim tbl As New DataTable("T")
        ISAMFile.AddColumn(tbl, "Amount", GetType(Decimal))
        ISAMFile.AddColumn(tbl, "Seq", GetType(Short))
        ISAMFile.AddColumn(tbl, "Big", GetType(Long))
        Dim idx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(idx, "ByAmountSeq")
        ISAMFile.AddIndexFld(idx, "Amount")
        ISAMFile.AddIndexFld(idx, "Seq")
        Dim fileName As String = TempFileName()
        Dim f As New ISAMFile
        f.Create(fileName, tbl.NewRow, idx, New CreateAttrs)
        f.Open(fileName, ISAMAccess.ReadWrite, ISAMShare.None)
        Assert.True(f.Status.OK, f.Status.ErrStr)

        ' Two rows share Amount 2.5, so Seq breaks the tie and -1 must come before 1; 2.49 must
        ' sort below 2.5, and -10.75 comes first.
        Dim rows = {Tuple.Create(2.5D, 1S), Tuple.Create(-10.75D, 3S), Tuple.Create(2.5D, -1S),
                    Tuple.Create(1000000.01D, 0S), Tuple.Create(0D, 7S), Tuple.Create(2.49D, 9S)}
        For Each t In rows
            Dim r As DataRow = f.NewRow
            r("Amount") = t.Item1
            r("Seq") = t.Item2
            ' Big exceeds Integer range and turns negative with Seq, e.g. Seq 9 gives 45000000000
            ' and Seq -1 gives -5000000000.
            r("Big") = 5000000000L * t.Item2
            f.Add(r)
            Assert.True(f.Status.OK, f.Status.ErrStr)
        Next

        ' LINQ gives the expected key order, Amount first and then Seq, for comparison with the
        ' file's own order.
        Dim expected = rows.OrderBy(Function(t) t.Item1).ThenBy(Function(t) t.Item2).ToList()
        Dim got As DataRow = f.NewRow
        f.GetFirstKey(got)
        For Each t In expected
            Assert.True(f.Status.OK, f.Status.ErrStr)
            Assert.Equal(t.Item1, got("Amount"))
            Assert.Equal(t.Item2, got("Seq"))
            Assert.Equal(5000000000L * t.Item2, got("Big"))
            f.GetNextKey(got)
        Next
        ' After the sixth row, one more GetNextKey must report EOF rather than another record.
        Assert.True(f.Status.EOF)
        f.Close()
    End Sub

End Class
