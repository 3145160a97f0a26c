''' <summary>
''' Builds test files the way a caller does: a table with an Integer key "Id" and a String "Name".
''' </summary>
Module Helpers

    Function TempFileName() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ixtador-tests")
        ' CreateDirectory does nothing when the folder already exists, and GetRandomFileName gives
        ' each test its own file in it.
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, Path.GetRandomFileName() & ".bDB")
    End Function

    ''' <summary>
    ''' Describes a table with a String Name of length 20 and a single index ById on Id. It returns
    ''' only the path, and callers open the file themselves. Passing Nothing for attrs gives default
    ''' CreateAttrs.
    ''' </summary>
    Function CreateFile(Optional ByVal attrs As CreateAttrs = Nothing) As String
        Dim tbl As New DataTable("T")
        ISAMFile.AddColumn(tbl, "Id", GetType(Integer))
        ISAMFile.AddColumn(tbl, "Name", GetType(String), 20)
        Dim idx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(idx, "ById")
        ISAMFile.AddIndexFld(idx, "Id")
        Dim fileName As String = TempFileName()
        Dim f As New ISAMFile
        f.Create(fileName, tbl.NewRow, idx, If(attrs, New CreateAttrs))
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Return fileName
    End Function

    Function OpenNew(Optional ByVal attrs As CreateAttrs = Nothing, Optional ByVal share As ISAMShare = ISAMShare.None) As ISAMFile
        Dim f As New ISAMFile
        f.Open(CreateFile(attrs), ISAMAccess.ReadWrite, share)
        Assert.True(f.Status.OK, f.Status.ErrStr)
        Return f
    End Function

    ''' <summary>
    ''' Name is derived from the key, e.g. id 7 gives "n7", which read tests compare against.
    ''' </summary>
    Sub AddRow(ByVal f As ISAMFile, ByVal id As Integer)
        Dim r As DataRow = f.NewRow
        r("Id") = id
        r("Name") = "n" & id
        f.Add(r)
        Assert.True(f.Status.OK, f.Status.ErrStr)
    End Sub

    Sub AddRows(ByVal f As ISAMFile, ByVal ids As IEnumerable(Of Integer))
        For Each id As Integer In ids
            AddRow(f, id)
        Next
    End Sub

    ''' <summary>Scrambled distinct Ids: (i * 7919) Mod 1009 for i = 1 to count.</summary>
    Function Scrambled(ByVal count As Integer) As List(Of Integer)
        Dim ids As New List(Of Integer)
        For i As Integer = 1 To count
            ' 7919 and 1009 are both prime, so for count up to 1009 the values are distinct and
            ' out of order; e.g. i = 1 gives 7919 Mod 1009 = 856.
            ids.Add((i * 7919) Mod 1009)
        Next
        Return ids
    End Function

    ''' <summary>Reads every Id with GetFirstKey/GetNextKey (or Last/Prev) and checks the end status.</summary>
    Function ReadIds(ByVal f As ISAMFile, Optional ByVal forward As Boolean = True) As List(Of Integer)
        Dim ids As New List(Of Integer)
        Dim r As DataRow = f.NewRow
        ' One row object is reused, and each Get overwrites it, so the Id is taken out before the
        ' next call.
        If forward Then f.GetFirstKey(r, ISAMRecLock.No) Else f.GetLastKey(r, ISAMRecLock.No)
        Do While f.Status.OK
            ids.Add(CInt(r("Id")))
            If forward Then f.GetNextKey(r, ISAMRecLock.No) Else f.GetPrevKey(r, ISAMRecLock.No)
        Loop
        ' The loop stops at the first non-OK status, and this check requires that status to be
        ' EOF, so any other error fails instead of quietly shortening the list.
        Assert.True(f.Status.EOF, f.Status.ErrStr)
        Return ids
    End Function

    ''' <summary>
    ''' Checks the red-black rules on the tree under GetRoot and returns the in-order node count.
    ''' </summary>
    Function CheckTree(ByVal f As ISAMFile) As Integer
        ' An empty tree returns 0 unchecked; otherwise the root must have color 0, which the walk
        ' treats as black.
        Dim root As ISAMNode = f.GetRoot()
        If root Is Nothing Then Return 0
        Assert.Equal(0, root.GetColor())
        Dim count As Integer
        Dim prev As ISAMKey = Nothing
        Walk(root, count, prev)
        Return count
    End Function

    Private Function Walk(ByVal n As ISAMNode, ByRef count As Integer, ByRef prev As ISAMKey) As Integer
        ' A sentinel leaf counts as one black node, so black heights start at 1.
        If n.GetSentinial() Then Return 1
        ' Color 1 is treated as red, and a red node must have two color-0 children.
        If n.GetColor() = 1 Then
            Assert.Equal(0, n.GetLeft().GetColor())
            Assert.Equal(0, n.GetRight().GetColor())
        End If
        Dim lh As Integer = Walk(n.GetLeft(), count, prev)
        Dim k As ISAMKey = n.GetKeyValue()
        ' Strictly rising in-order keys show both correct search order and no duplicate keys.
        If prev IsNot Nothing Then Assert.True(prev < k, "in-order keys must rise")
        prev = k
        count += 1
        Dim rh As Integer = Walk(n.GetRight(), count, prev)
        ' Both subtrees must have the same black height; e.g. a black node over two sentinels
        ' gives 1 + 1 = 2.
        Assert.Equal(lh, rh)
        Return lh + If(n.GetColor() = 0, 1, 0)
    End Function

End Module
