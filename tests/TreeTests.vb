''' <summary>
''' Checks an ISAMFile's keyed tree through its public calls. Rows are added under sets of Id values
''' and read back in ascending and descending order, and counts are checked against NumRecords. The
''' tree is checked again after deletes and re-adds, and the RRN segment dump is parsed to confirm
''' that its parent and child links agree. Each test opens its own file and closes it at the end.
''' </summary>
Public Class TreeTests

    <Fact>
    Public Sub ScrambledRowsComeBackInKeyOrderBothWays()
        Dim f As ISAMFile = OpenNew()
        Dim ids As List(Of Integer) = Scrambled(1000)
        AddRows(f, ids)
        ids.Sort()
        Assert.Equal(ids, ReadIds(f))
        ids.Reverse()
        ' After Reverse the list holds the Ids in descending order, which is what reading with
        ' False must yield.
        Assert.Equal(ids, ReadIds(f, False))
        f.Close()
    End Sub

    <Fact>
    Public Sub TreeStaysRedBlackAndCountsEveryRecord()
        Dim f As ISAMFile = OpenNew()
        AddRows(f, Scrambled(200))
        Assert.Equal(f.NumRecords, CheckTree(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub DeletingEveryOtherRowAndAddingKeepsOrderAndCounts()
        Dim f As ISAMFile = OpenNew()
        Dim ids As List(Of Integer) = Scrambled(200)
        AddRows(f, ids)
        Dim kept As New List(Of Integer)
        For i As Integer = 0 To ids.Count - 1
            ' Odd positions are kept, and even positions are located by key and deleted, so 100 of
            ' the 200 rows are removed.
            If i Mod 2 = 1 Then kept.Add(ids(i)) : Continue For
            Dim r As DataRow = f.NewRow
            r("Id") = ids(i)
            ' GetKey positions on the row whose Id matches and locks it, so the following Delete
            ' acts on that record.
            f.GetKey(r, ISAMRecLock.Yes)
            Assert.True(f.Status.OK, f.Status.ErrStr)
            f.Delete()
            Assert.True(f.Status.OK, f.Status.ErrStr)
        Next
        For id As Integer = 2000 To 2049
            AddRow(f, id)
            kept.Add(id)
        Next
        kept.Sort()
        Assert.Equal(kept, ReadIds(f))
        ' 100 kept rows plus 50 added give 150 expected records.
        Assert.Equal(CLng(kept.Count), f.NumRecords)
        Assert.Equal(kept.Count, CheckTree(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub RRNSegmentTreeListsSegmentsInOrderWithParentLinks()
        Dim attrs As New CreateAttrs
        attrs.RRNSegSize = 4
        Dim f As ISAMFile = OpenNew(attrs)
        For id As Integer = 1 To 40
            AddRow(f, id)
        Next
        Dim lines As String() = f.TravDmpRRN()
        ' 40 rows in segments of 4 give 10 segments, one dump line each.
        Assert.Equal(10, lines.Length)
        Dim links As New Dictionary(Of String, String())
        Dim prevRBA As Long = -1
        For Each line As String In lines
            ' "RBA L=left,R=right,P=parent, Color"
            Dim rba As String = line.Split(" "c)(0)
            Assert.True(CLng(rba) > prevRBA, "segments must be listed in order")
            prevRBA = CLng(rba)
            Dim parts As String() = line.Substring(rba.Length + 1).Split(","c)
            ' Substring(2) drops the "L=", "R=" and "P=" prefixes, and an empty value means no
            ' link.
            links(rba) = {parts(0).Substring(2), parts(1).Substring(2), parts(2).Substring(2)}
        Next
        Dim roots As Integer
        For Each kv As KeyValuePair(Of String, String()) In links
            ' Exactly one node may lack a parent, and every other node must appear as its parent's
            ' left or right child.
            If kv.Value(2) = "" Then roots += 1 Else Assert.True(links(kv.Value(2))(0) = kv.Key Or links(kv.Value(2))(1) = kv.Key)
            If kv.Value(0) <> "" Then Assert.Equal(kv.Key, links(kv.Value(0))(2))
            If kv.Value(1) <> "" Then Assert.Equal(kv.Key, links(kv.Value(1))(2))
        Next
        Assert.Equal(1, roots)
        f.Close()
    End Sub

End Class
