''' <summary>
''' A short walk through IXTADOR: describe a table, create and open its file, add rows, list
''' them in key order, rewrite one, delete one and list them again.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        If args.Length <> 1 Then
            Console.WriteLine("Usage: Example <data file>")
            Return
        End If

        ' Describe the table: an Integer key, a String name and a Decimal amount.
        Dim tbl As New DataTable("Demo")
        ISAMFile.AddColumn(tbl, "Id", GetType(Integer))
        ISAMFile.AddColumn(tbl, "Name", GetType(String), 30)
        ISAMFile.AddColumn(tbl, "Amount", GetType(Decimal))
        Dim idx As New ISAMFile.IdxDesc
        ISAMFile.AddIndex(idx, "ById")
        ISAMFile.AddIndexFld(idx, "Id")

        Dim f As New ISAMFile
        f.Create(args(0), tbl.NewRow, idx, New CreateAttrs, True)
        If Not Check(f) Then Return
        f.Open(args(0), ISAMAccess.ReadWrite, ISAMShare.None)
        If Not Check(f) Then Return

        Dim ids As Integer() = {30, 10, 50, 20, 40}
        Dim names As String() = {"Carol", "Ada", "Edsger", "Brian", "Dennis"}
        For i As Integer = 0 To ids.Length - 1
            Dim r As DataRow = f.NewRow
            r("Id") = ids(i)
            r("Name") = names(i)
            r("Amount") = ids(i) * 1.25D
            f.Add(r)
            Check(f)
        Next
        List(f, "Rows in key order:")

        ' Find row 20 with a record lock, change its name and write it back.
        Dim row As DataRow = f.NewRow
        row("Id") = 20
        f.GetKey(row, ISAMRecLock.Yes)
        If Check(f) Then
            row("Name") = "Brian W."
            f.ReWrite(row)
            Check(f)
        End If

        ' Find row 40 the same way and delete it.
        row = f.NewRow
        row("Id") = 40
        f.GetKey(row, ISAMRecLock.Yes)
        If Check(f) Then
            f.Delete()
            Check(f)
        End If
        List(f, "After rewriting 20 and deleting 40 (" & f.NumRecords & " records):")

        f.Close()
        Check(f)
    End Sub

    Sub List(ByVal f As ISAMFile, ByVal title As String)
        Console.WriteLine(title)
        Dim r As DataRow = f.NewRow
        f.GetFirstKey(r, ISAMRecLock.No)
        Do While f.Status.OK
            Console.WriteLine("  {0,3}  {1,-10} {2,8}", r("Id"), r("Name"), r("Amount"))
            f.GetNextKey(r, ISAMRecLock.No)
        Loop
        If Not f.Status.EOF Then Check(f)
    End Sub

    Function Check(ByVal f As ISAMFile) As Boolean
        If Not f.Status.OK Then Console.WriteLine("Error: " & f.Status.ErrStr)
        Return f.Status.OK
    End Function

End Module
