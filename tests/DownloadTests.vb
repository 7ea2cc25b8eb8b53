Imports System.IO
Imports System.Net
Imports Xunit

Public Class DownloadTests
    Const MB As Integer = 1024 * 1024

    Private Shared Function RandomBytes(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Call New Random(n).NextBytes(b)
        Return b
    End Function

    Private Shared Function NewTempdir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "yundl-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Runs one download as the start does, with the parts in tempdir; returns its result.
    Private Shared Function Fetch(ByVal url As String, ByVal savepath As String, ByVal tempdir As String) As Boolean
        Return New MuilteDownload(savepath, New CookieCollection, url, Nothing, tempdir).MuilteDownloadThread()
    End Function

    <Fact>
    Public Sub DownloadsBlocksWithCookieRefererAndUserAgent()
        Dim data() As Byte = RandomBytes(9 * MB)
        Dim tempdir As String = NewTempdir()
        Dim savepath As String = tempdir.TrimEnd(Path.DirectorySeparatorChar) & ".bin"
        Dim output As New StringWriter
        Dim stdout As TextWriter = Console.Out
        Using server As New RangeServer(data)
            Dim cl As New CookieCollection
            cl.Add(New Cookie("sid", "42"))
            Dim md As New MuilteDownload(savepath, cl, server.url, "http://127.0.0.1/page", tempdir)
            md.DownloadUA = "YunDL-test"
            Console.SetOut(output)
            Try
                Assert.True(md.MuilteDownloadThread())
            Finally
                Console.SetOut(stdout)
            End Try
            Assert.Equal(data, File.ReadAllBytes(savepath))
            Assert.False(Directory.Exists(tempdir))
            Assert.Equal(3, server.Ranged.Count)
            For Each headers In server.Ranged
                Assert.Equal("sid=42", headers("Cookie"))
                Assert.Equal("http://127.0.0.1/page", headers("Referer"))
                Assert.Equal("YunDL-test", headers("User-Agent"))
            Next
        End Using
        Assert.Contains("," & data.Length & "," & data.Length & ",1" & Environment.NewLine, output.ToString())
        File.Delete(savepath)
    End Sub

    <Fact>
    Public Sub FailedDownloadReturnsFalseStopsItsSpeedThreadAndSavesNothing()
        Using server As New RangeServer(RandomBytes(MB))
            ' A plain 200, a missing file, and a join into a folder that does not exist.
            For Each c In {Tuple.Create(True, "", "saved.bin"), Tuple.Create(False, "-missing", "saved.bin"), Tuple.Create(False, "", "missing/saved.bin")}
                server.Plain = c.Item1
                Dim tempdir As String = NewTempdir()
                Dim md As New MuilteDownload(tempdir & c.Item3, New CookieCollection, server.url & c.Item2, Nothing, tempdir)
                Assert.False(md.MuilteDownloadThread())
                Assert.False(File.Exists(tempdir & c.Item3))
                Assert.True(md.show Is Nothing OrElse md.show.Join(5000))
                Directory.Delete(tempdir, True)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ResumesOnlyTheMissingBytesOfParts()
        Dim data() As Byte = RandomBytes(10 * MB)
        Dim tempdir As String = NewTempdir()
        Dim savepath As String = tempdir.TrimEnd(Path.DirectorySeparatorChar) & ".bin"
        File.WriteAllBytes(tempdir & "tmp0", data.Take(MB).ToArray())
        File.WriteAllBytes(tempdir & "tmp1", data.Skip(4 * MB).Take(4 * MB).ToArray())
        Using server As New RangeServer(data)
            ' The first request for the partial part fails, so its bytes are found on a retry. The
            ' last block's reply is cut off halfway, so a retry resumes it.
            server.FailOnce = "bytes=0-4194303"
            server.CutOnce = "bytes=8388608-10485759"
            Assert.True(Fetch(server.url, savepath, tempdir))
            Dim ranges = server.Ranged.Select(Function(h) h("Range")).ToList()
            Assert.Contains("bytes=1048576-4194303", ranges)
            Assert.Contains("bytes=9437184-10485759", ranges)
        End Using
        Assert.Equal(data, File.ReadAllBytes(savepath))
        Assert.False(Directory.Exists(tempdir))
        File.Delete(savepath)
    End Sub

    <Fact>
    Public Sub PartOneByteShortOrLongerThanItsBlockJoinsTheRightFile()
        Dim data() As Byte = RandomBytes(10 * MB)
        For Each part As Byte() In {data.Take(4 * MB - 1).ToArray(), RandomBytes(5000000)}
            Dim tempdir As String = NewTempdir()
            Dim savepath As String = tempdir.TrimEnd(Path.DirectorySeparatorChar) & ".bin"
            File.WriteAllBytes(tempdir & "tmp0", part)
            Using server As New RangeServer(data)
                Assert.True(Fetch(server.url, savepath, tempdir))
            End Using
            Assert.Equal(data, File.ReadAllBytes(savepath))
            Assert.False(Directory.Exists(tempdir))
            File.Delete(savepath)
        Next
    End Sub

    ' Runs YunDL.exe under Mono as the README starts it; returns its exit code and output.
    Private Shared Function Start(ByVal args As String) As Tuple(Of Integer, String)
        Dim info As New ProcessStartInfo("mono", """" & GetType(MuilteDownload).Assembly.Location & """ " & args)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Tuple.Create(p.ExitCode, output)
        End Using
    End Function

    <Fact>
    Public Sub StartDownloadsIntoDefaultTempdirOrPrintsUsage()
        Dim data() As Byte = RandomBytes(5000)
        Dim savepath As String = NewTempdir() & "small.bin"
        Using server As New RangeServer(data)
            Assert.Equal(0, Start(server.url & " """ & savepath & """ """" """" ""a=1; b=2""").Item1)
            Assert.Equal("a=1; b=2", server.Ranged(0)("Cookie"))
        End Using
        Assert.Equal(data, File.ReadAllBytes(savepath))
        Assert.False(Directory.Exists(savepath & ".parts"))
        Dim usage = Start("")
        Assert.Equal(2, usage.Item1)
        Assert.StartsWith("usage:", usage.Item2)
        Directory.Delete(Path.GetDirectoryName(savepath), True)
    End Sub
End Class
