' Downloads one URL as parallel ranged pieces and joins them into a single file.
' MuilteDownloadThread first asks the server for the total length, cuts it into 4 MiB blocks,
' starts a speed-printing thread and threadNum worker threads, then waits on one AutoResetEvent
' per worker. Each worker runs MultiDownload: it takes the next free block index from mapindex
' under locker and writes that block to its own part file in tempdir, resuming from whatever bytes
' the file already holds. The workers share readcount, seekcount and the download flag, and a
' worker that fails clears download, which stops the rest. Only after all workers have signalled
' are the parts appended in index order to savepath.
Imports System.Net
Imports System.IO
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports CommHttp
Public Class MuilteDownload
    ''' <summary>
    ''' Win32 call made after every buffer write, so the part file's bytes reach the disk and not
    ''' just the OS cache before the next read.
    ''' </summary>
    Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal handle As IntPtr) As Boolean

    Public cl As New System.Net.CookieCollection
    Public savepath, url, strrefurl As String
    Public res As String
    Public block As Integer
    Public blocksize As Long 'block大小
    Public filebytes() As Byte '文件byte数组
    Public alen As Long ' 文件长度
    ''' <summary>
    ''' Workers pull blocks one at a time, so with five threads a 3-block file leaves two workers
    ''' exiting at once, while a 20-block file gives each worker several blocks in turn.
    ''' </summary>
    Public threadNum As Integer = 5 '开5个线程
    Public modblock() As Integer '每个block的大小
    Public blockcount As Integer ' block数量
    Public tempdir As String '临时目录
    ''' <summary>
    ''' One event per worker, set by that worker when it leaves MultiDownload; the coordinator waits
    ''' on all of them.
    ''' </summary>
    Private autorest() As System.Threading.AutoResetEvent
    Private threads() As Threading.Thread
    ''' <summary>
    ''' Shared stop flag: a failing worker sets it False, which stops the other workers from taking
    ''' new blocks and ends their read loops.
    ''' </summary>
    Public download As Boolean = True '下载是否正常
    Public DownloadUA As String = UA
    ''' <summary>
    ''' tempdir is joined to part names by plain concatenation, so it needs a trailing separator for
    ''' the parts to land inside it.
    ''' </summary>
    Sub New(ByVal _savepath As String, ByVal _cl As System.Net.CookieCollection, _url As String, _strrefurl As String, _tempdir As String)
        savepath = _savepath
        cl = _cl
        url = _url
        strrefurl = _strrefurl
        tempdir = _tempdir
    End Sub

    Public show As Threading.Thread
    ''' <summary>
    ''' Returns True only when the workers finish without clearing download and the merged file's
    ''' length equals readcount; a failure or a caught exception leads to False.
    ''' </summary>
    Public Function MuilteDownloadThread() As Boolean
        download = True '设为true
        '创建临时目录设为隐藏
        If Not IO.Directory.Exists(tempdir) Then IO.Directory.CreateDirectory(tempdir)
        SetAttr(tempdir, FileAttribute.Hidden)
        Dim httpe As HttpWebRequest '请求request
        Dim httper As HttpWebResponse '请求response
        Dim hp As HttpProc ' 封装的webtool
        Try
            hp = New HttpProc(url, cl)
            httpe = hp.CreateRequest
            httpe.UserAgent = DownloadUA
            httpe.Referer = strrefurl
            httper = Nothing
            ' This first response only supplies the full length. It is closed at once, and the
            ' blocks are fetched by separate ranged requests.
            httper = httpe.GetResponse
            alen = httper.ContentLength '获取文件大小
            If httpe IsNot Nothing Then httpe.Abort()
            If httper IsNot Nothing Then httper.Close()

            Dim i, j As Integer
            blocksize = 4 * 1024 * 1024 '每次开线程可以下载的量
            ' Example: an alen of 10485760 (10 MiB) gives Ceiling(2.5) = 3 blocks. All three are
            ' set to 4194304, then the remainder 2097152 replaces the last one, so the sizes add
            ' up to alen.
            blockcount = Math.Ceiling(alen / blocksize)
            ReDim modblock(0 To blockcount - 1)
            For i = 0 To blockcount - 1
                modblock(i) = blocksize
            Next
            If alen Mod blocksize > 0 Then modblock(modblock.Length - 1) = alen Mod blocksize

            ' The speed thread loops until it is aborted, which happens on both failure and
            ' success.
            show = New Threading.Thread(AddressOf showspeed)
            show.Start() '开始显示速度线程


            ReDim autorest(0 To threadNum - 1)
            ReDim threads(0 To threadNum - 1)
            download = True
            ' Reset once, before any worker counts into them.
            readcount = 0
            seekcount = 0
            For i = 0 To threadNum - 1
                Dim auto As New Threading.AutoResetEvent(False)
                autorest(i) = auto
                Dim t As New Threading.Thread(AddressOf MultiDownload)
                threads(i) = t
                t.Name = i
                t.Start(auto)
            Next
            Dim arp As System.Threading.AutoResetEvent
            ' Calling WaitOne on each event in turn returns only after every worker has finished,
            ' whether it succeeded or not.
            For Each arp In autorest
                arp.WaitOne()
            Next
            If download = False Then ' 如果中断了就返回false
                show.Abort()
                Return False
            End If
            ' Parts are appended, so any old target file must go first or its bytes would stay at
            ' the front.
            If File.Exists(savepath) Then File.Delete(savepath) ' 如果目标文件存在就删除
            Dim filename As String
            ' 复制临时文件按顺序合并,这里有可能的文件比较大文件比较多,8G效率不高
            For j = 0 To modblock.Length - 1
                filename = String.Format(tempdir + "tmp{0}", j)
                ' Each part is read wholly into memory (at most one 4 MiB block) and appended.
                ' Part j holds the bytes from j*blocksize, so index order rebuilds the file.
                My.Computer.FileSystem.WriteAllBytes(savepath, My.Computer.FileSystem.ReadAllBytes(filename), True)
                File.Delete(filename)
            Next

            show.Abort()
                ' 下载完成了判断一下文件大小是否相等
                Try
                ' readcount sums the bytes found on disk plus the bytes received. When it does not
                ' match the merged length, the temp directory is kept and False is returned.
                If New FileInfo(savepath).Length = readcount Then
                    Try
                        ' Two removal tries, each ignoring errors, so a leftover directory does
                        ' not turn a matching download into False.
                        My.Computer.FileSystem.DeleteDirectory(tempdir, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex As Exception

                    End Try
                        Try
                            Directory.Delete(tempdir, True)
                        Catch ex As Exception

                        End Try

                        Return True
                    End If
                Catch ex As Exception
                    Console.WriteLine("error:95")
                End Try
            Return False
        Catch ex As Exception
            Console.WriteLine("error:96")
            If show IsNot Nothing Then show.Abort()
        End Try
    End Function

    Private readcount, seekcount As Long '统计读的数量,其中seek是速度
    Dim dt As DateTime = New DateTime()
    ''' <summary>
    ''' Prints the average rate since start, not the current one, because seekcount is the total of
    ''' bytes received this run. Example: 3000000 bytes after 1500 ms gives 2000000 per second.
    ''' Nothing is printed until some bytes arrive.
    ''' </summary>
    Sub showspeed()
        '显示速度
        dt = Now
        While True

            Dim ts As Integer = Now.Subtract(dt).TotalMilliseconds
            If ts <= 0 Then ts = 1000
            Dim speed As Integer = seekcount / ts * 1000
            If speed > 0 Then Console.WriteLine(FT(speed) & "," & bfb(readcount, alen) & "," & readcount & "," & alen & "," & 1)
        End While
    End Sub

    Dim locker As New Object
    Dim al As New ArrayList()
    ''' <summary>
    ''' Next block to hand out. It is read and advanced only under locker, so no two workers get the
    ''' same block.
    ''' </summary>
    Dim mapindex As Integer
    ''' <summary>
    ''' Worker loop: it claims block indexes one by one and makes attempts 0 to 10 for each. It
    ''' returns only when no blocks remain, the shared flag is cleared, or a block fails.
    ''' </summary>
    Function MultiDownload(ByVal m As System.Threading.AutoResetEvent) As Boolean
        Dim xret As Boolean = False
        Dim filename As String '保存的临时的文件名称
        Dim mod_url As String ' 当前请求的地址
        Dim is_chunked As Boolean
        Dim is_206 As Boolean
        Dim index As Integer ' 当前临时文件名称
        Dim file_stream As FileStream ' 文件读写流
        Dim httpe As HttpWebRequest  ' http 请求
        Dim httper As HttpWebResponse 'http 返回
        Dim buf() As Byte '数据缓冲区
        Dim hp As HttpProc
        Dim attempt As Integer
        Dim i As Integer
        Dim range_start, range_end As Long
        Dim hasData As Boolean
        Dim rd_len As Long
        Dim rd_counted As Boolean
        Dim ContentLength As Long
        Dim to_write As Integer
        Try
            hasData = False
            While True
                SyncLock locker
                    If mapindex >= blockcount Or download = False Then '唯一一个退出线程的地方
                        xret = True
                        Exit While
                    Else
                        index = mapindex
                        mapindex = mapindex + 1
                    End If
                End SyncLock
                is_206 = False
                mod_url = url
                is_chunked = False
                ' rd_counted is reset per block, so the bytes already in a part file enter
                ' readcount once even over many attempts. Bytes read by a failed attempt were
                ' already counted as they arrived.
                rd_counted = False
                For attempt = 0 To 10  ' 循环尝试下载10次

                    httpe = Nothing
                    httper = Nothing
                    Try
                        file_stream = Nothing
                        hp = New HttpProc(mod_url, cl)
                        httpe = hp.CreateRequest
                        If Not is_chunked Then
                            ' index is Integer but blocksize is Long, so the offset is computed in
                            ' Long. Example: block 2 of a 10 MiB file asks for bytes 8388608 to
                            ' 10485759.
                            httpe.AddRange(index * blocksize, index * blocksize + Math.Min(modblock(index), blocksize) - 1)
                        Else
                            httpe.SendChunked = True
                        End If

                        httpe.UserAgent = DownloadUA
                        httpe.Referer = strrefurl
                        httpe.KeepAlive = True
                        httpe.Timeout = 10000 ' 10秒超时
                        httpe.Method = "GET"
                        httper = httpe.GetResponse

                        filename = tempdir & "tmp" & index
                        If Not is_chunked Then
                            ' OpenOrCreate keeps bytes from an earlier attempt or run so the block
                            ' can resume. In chunked mode the part is truncated, since no range is
                            ' sent.
                            file_stream = New FileStream(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                        Else
                            file_stream = New FileStream(filename, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                        End If

                        rd_len = file_stream.Length
                        SyncLock locker
                            ' Bytes already on disk are counted only by the first attempt that opens
                            ' the part, so retries do not add them to readcount twice.
                            If Not rd_counted Then
                                readcount = readcount + rd_len
                                rd_counted = True
                            End If
                        End SyncLock

                        ' Resume path: the first reply's length is taken as the block's full size
                        ' and compared with what is already on disk.
                        If IO.File.Exists(filename) = True AndAlso rd_len > 0 Then '如果临时文件存在那么已读取的大小就应该不能为0
                            ' The reply's length is kept before the reply is closed.
                            ContentLength = httper.ContentLength
                            If httpe IsNot Nothing Then httpe.Abort() ' 释放http 连接
                            If httper IsNot Nothing Then httper.Close()
                            ' Up to three tries to get a 206 reply for the missing tail of the
                            ' block.
                            For i = 0 To 2
                                Try
                                    If rd_len > ContentLength AndAlso ContentLength > 0 Then
                                        '防止本地文件大于文件大小,会卡死
                                        If file_stream IsNot Nothing Then file_stream.Close()
                                        If httpe IsNot Nothing Then httpe.Abort()
                                        If httper IsNot Nothing Then httper.Close()
                                        File.Delete(filename)
                                        file_stream = New FileStream(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
                                        SyncLock locker
                                            readcount = readcount - rd_len
                                        End SyncLock
                                        rd_len = 0
                                    End If
                                    ' Example: 4194304 bytes on disk and a reply length of 4194304
                                    ' mean the part is complete, so no data is fetched.
                                    If rd_len = ContentLength AndAlso rd_len > 0 AndAlso ContentLength > 0 Then
                                        ' 如果本地文件跟返回的大小相等
                                        GoTo down_length_eq
                                    End If
                                    file_stream.Seek(0, SeekOrigin.End)
                                    hp = New HttpProc(mod_url, cl)
                                    httpe = hp.CreateRequest
                                    httpe.UserAgent = DownloadUA
                                    httpe.Referer = strrefurl
                                    httpe.KeepAlive = True
                                    httpe.Method = "GET"
                                    httpe.Timeout = 5000
                                    ' Example: block 1 with 1048576 bytes on disk asks for 5242880
                                    ' to 8388607. A range_start past range_end means nothing is
                                    ' left.
                                    range_start = index * blocksize + rd_len

                                    range_end = index * blocksize + Math.Min(modblock(index), blocksize) - 1
                                    If range_start > range_end Then GoTo down_length_eq '如果超过结尾了就跳出
                                    httpe.AddRange(range_start, range_end)

                                    ' The previous reply is closed before it is replaced.
                                    If httper IsNot Nothing Then httper.Close()
                                    httper = httpe.GetResponse
                                    If httper.StatusCode = HttpStatusCode.PartialContent Then
                                        is_206 = True
                                        Exit For
                                    ElseIf httper.StatusCode = HttpStatusCode.Found AndAlso httper.Headers.Item("Transfer-Encoding") = "chunked" Then
                                        If is_chunked Then GoTo down_start
                                        is_chunked = True
                                        mod_url = httper.Headers.Item("Location")
                                        ' This Continue For moves to the next of the three inner
                                        ' tries, not to the next attempt.
                                        Continue For ' 继续尝试
                                    Else
                                        Threading.Thread.Sleep(1000)
                                        Continue For '继续尝试
                                    End If


                                Catch ex As WebException
                                    ' Errors here are printed and the inner loop moves on. If no
                                    ' try gets a 206, the check below ends the worker.
                                    Console.WriteLine(ex.Message)
                                Catch ex As Exception
                                    Console.WriteLine(ex.Message)
                                Finally
                                End Try

                            Next
                        Else
                            file_stream.Seek(0, SeekOrigin.End)
                            '判断文件是否能读取
                            If httper.StatusCode = HttpStatusCode.PartialContent Then
                                is_206 = True

                            ElseIf httper.StatusCode = HttpStatusCode.Found AndAlso httper.Headers.Item("Transfer-Encoding") = "chunked" Then
                                If is_chunked Then GoTo down_start
                                is_chunked = True
                                mod_url = httper.Headers.Item("Location")
                                ' The next outer attempt sends a chunked request with no range to
                                ' the new URL and truncates the part.
                                Continue For ' 继续尝试
                            End If
                        End If
                        ' A reply that is neither a 206 nor a chunked redirect ends the whole
                        ' worker, not just this attempt. The flag is then cleared below, which
                        ' stops the other workers too.
                        If is_206 = False Then
                            xret = False
                            Exit While
                        End If

down_start:
                        ReDim buf(1024 * 1024 - 1)
                        to_write = 0

                        hasData = True
                        While download '下载是否已中断
                            ContentLength = httper.ContentLength
                            ' A length of -1, as with a chunked reply, is read as a full block.
                            ' Example: a 2097152-byte part with a 1 MiB buffer takes two full
                            ' reads; then the count drops to 0 and Read returns 0.
                            If ContentLength = -1 Then ContentLength = blocksize
                            rd_len = httper.GetResponseStream.Read(buf, 0, Math.Min(buf.Length, ContentLength - to_write))
                            SyncLock locker
                                readcount = readcount + rd_len
                                seekcount = seekcount + rd_len
                                to_write = to_write + rd_len
                            End SyncLock
                            If rd_len > 0 Then

                                file_stream.Write(buf, 0, rd_len)
                                file_stream.Flush()

                                ' A failed disk flush throws, which fails this attempt; the next
                                ' attempt resumes from the part file's length.
                                If Not FlushFileBuffers(file_stream.Handle) Then
                                    Throw New System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error(), "Win32 FlushFileBuffers returned error for " & file_stream.Name)

                                End If
                            Else
                                ' A reply that ends before its Content-Length was cut off, so the
                                ' attempt fails and the next one resumes the part.
                                If to_write < httper.ContentLength Then Throw New IOException("Reply ended early for " & filename)
                                Exit While
                            End If
                        End While
down_length_eq:
                        If httpe IsNot Nothing Then httpe.Abort()
                        If httper IsNot Nothing Then httper.Close()
                        If hasData AndAlso to_write = 0 Then
                            xret = False
                            Exit For
                        End If
                        xret = True
                        Exit For
                    Catch ex As WebException
                        ' An error on an attempt is printed with the worker's name, and the next
                        ' attempt starts, resuming from the part file's length.
                        Console.WriteLine(Threading.Thread.CurrentThread.Name + Space(3) + ex.Message)
                        xret = False
                        Continue For
                    Catch ex As Exception
                        Console.WriteLine(Threading.Thread.CurrentThread.Name + Space(3) + ex.Message)
                        xret = False
                        Continue For
                    Finally
                        ' Runs on every exit from an attempt, including Exit While and Continue
                        ' For, so the part file is released before the next attempt reopens it
                        ' with FileShare.None.
                        If file_stream IsNot Nothing Then file_stream.Close()
                        If httpe IsNot Nothing Then httpe.Abort()
                        If httper IsNot Nothing Then httper.Close()
                    End Try
                Next
                ' 下载失败.退出
                If xret = False Then Exit While
            End While
        Catch ex As Exception
            xret = False
            Console.WriteLine(ex)
        End Try
        If xret = False Then '不能下载就设置为下载失败
            download = False
        End If
        ' The outer Try catches exceptions from the loop, so a worker that fails still reaches
        ' this Set and the coordinator's wait does not hang on it.
        If Not m Is Nothing Then m.Set()

    End Function
End Class
