Imports System.Diagnostics

''' <summary>
''' Record locks only conflict between processes, so the test runs a second copy of this test
''' assembly as the other user (see Main).
''' </summary>
Public Class SharedLockTests

    ''' <summary>
    ''' Run as "IXTADOR.Tests.exe hold FILE": locks row 1 of FILE, says "locked", waits, rewrites
    ''' its name to "held" and closes.
    ''' </summary>
    Public Shared Sub Main(ByVal args As String())
        Dim f As New ISAMFile
        f.Open(args(1), ISAMAccess.ReadWrite, ISAMShare.ReadWrite)
        Dim r As DataRow = f.NewRow
        r("Id") = 1
        f.GetKey(r, ISAMRecLock.Yes)
        Console.WriteLine(If(f.Status.OK, "locked", f.Status.ErrStr))
        Threading.Thread.Sleep(1500)
        r("Name") = "held"
        f.ReWrite(r)
        f.Close()
    End Sub

    <Fact>
    Public Sub ALockedRecordMakesAnotherProcessWaitForIt()
        Dim f As ISAMFile = OpenNew(Nothing, ISAMShare.ReadWrite)
        AddRow(f, 1)

        ' CodeBase, not Location: the test runner may run a shadow copy without IXTADOR.dll beside it.
        Dim exe As String = New Uri(GetType(SharedLockTests).Assembly.CodeBase).LocalPath
        Dim info As New ProcessStartInfo("mono", """" & exe & """ hold """ & f.FileName & """")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using other As Process = Process.Start(info)
            Assert.Equal("locked", other.StandardOutput.ReadLine())
            Dim r As DataRow = f.NewRow
            r("Id") = 1
            f.GetKey(r, ISAMRecLock.Yes)
            Assert.True(f.Status.OK, f.Status.ErrStr)
            Assert.Equal("held", r("Name"))
            f.Release()
            other.WaitForExit()
        End Using
        f.Close()
    End Sub

End Class
