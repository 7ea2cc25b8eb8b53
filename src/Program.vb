Imports System.Net
Imports System.IO
Module Program
    ' YunDL <url> <savepath> [tempdir] [referer] [cookies]
    Sub Main(ByVal args() As String)
        If args.Length < 2 Then
            Console.WriteLine("usage: YunDL <url> <savepath> [tempdir] [referer] [cookies as a=1; b=2]")
            Environment.Exit(2)
        End If
        Dim tempdir As String = If(args.Length > 2 AndAlso args(2) <> "", args(2), args(1) & ".parts")
        ' MuilteDownload joins tempdir and "tmp" with no separator.
        If Not tempdir.EndsWith(Path.DirectorySeparatorChar) Then tempdir = tempdir & Path.DirectorySeparatorChar
        Dim cl As New CookieCollection
        If args.Length > 4 Then
            For Each pair As String In args(4).Split(";"c)
                Dim eq As Integer = pair.IndexOf("="c)
                If eq > 0 Then cl.Add(New Cookie(pair.Substring(0, eq).Trim, pair.Substring(eq + 1).Trim))
            Next
        End If
        Dim md As New MuilteDownload(args(1), cl, args(0), If(args.Length > 3, args(3), Nothing), tempdir)
        ' The speed thread is not ended on every path, so the exit is forced.
        Environment.Exit(If(md.MuilteDownloadThread(), 0, 1))
    End Sub
End Module
