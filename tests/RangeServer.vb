Imports System.Net
Imports System.Collections.Specialized
''' <summary>
''' A small HTTP server on 127.0.0.1 that serves data at /file, answering a Range with 206, or
''' with a plain 200 when Plain is set. Any other path answers 404. Ranged requests' headers are kept.
''' A request whose Range equals FailOnce answers 503, once; one whose Range equals CutOnce gets half
''' its body before the connection is dropped, once.
''' </summary>
Public Class RangeServer
    Implements IDisposable
    Public data() As Byte
    Public Plain As Boolean
    Public FailOnce As String
    Public CutOnce As String
    Public Ranged As New List(Of NameValueCollection)
    Public url As String
    Private listener As New HttpListener

    Sub New(ByVal _data() As Byte)
        data = _data
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        url = "http://127.0.0.1:" & port & "/file"
        listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Sub Answer(ByVal ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = listener.EndGetContext(ar)
            listener.BeginGetContext(AddressOf Answer, Nothing)
            If ctx.Request.Url.AbsolutePath <> "/file" Then
                ctx.Response.StatusCode = 404
                ctx.Response.Close()
                Return
            End If
            Dim first As Long = 0, last As Long = data.Length - 1
            Dim range As String = ctx.Request.Headers("Range")
            If range IsNot Nothing Then
                SyncLock Ranged
                    Ranged.Add(New NameValueCollection(ctx.Request.Headers))
                End SyncLock
            End If
            If range IsNot Nothing AndAlso range = FailOnce Then
                FailOnce = Nothing
                ctx.Response.StatusCode = 503
                ctx.Response.Close()
                Return
            End If
            If range IsNot Nothing AndAlso Not Plain Then
                Dim ends() As String = range.Substring("bytes=".Length).Split("-"c)
                first = ends(0)
                If ends(1) <> "" Then last = Math.Min(last, CLng(ends(1)))
                ctx.Response.StatusCode = 206
                ctx.Response.AddHeader("Content-Range", "bytes " & first & "-" & last & "/" & data.Length)
            End If
            ctx.Response.ContentLength64 = last - first + 1
            If range IsNot Nothing AndAlso range = CutOnce Then
                CutOnce = Nothing
                ctx.Response.OutputStream.Write(data, first, (last - first + 1) \ 2)
                ctx.Response.Abort()
                Return
            End If
            ctx.Response.OutputStream.Write(data, first, last - first + 1)
            ctx.Response.Close()
        Catch ex As Exception
            ' The client closed the connection early, as the length request does, or the server was closed.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
