Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports TileServer
Imports Xunit

''' <summary>
''' Creates the servers as the host does and calls them through IServer. Google's servers are out of
''' reach, so every request goes to a proxy on this machine: a listener of the test's own that keeps
''' the requested URL and answers with the content type that the test names.
''' </summary>
Public Class GoogleTests
    Implements IDisposable

    Private ReadOnly Filename As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private RequestedUrl As String

    Private Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ''' <summary>
    ''' Downloads one tile into Filename. Where ContentType is Nothing, nothing listens on the proxy's port.
    ''' </summary>
    Private Function Download(ByVal ServerType As Type, ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Integer, ByVal ContentType As String) As Boolean
        Dim Port As Integer = FreePort()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Port)
        Dim Server As IServer = CType(Activator.CreateInstance(ServerType), IServer)
        Dim Listener As New HttpListener()
        If ContentType IsNot Nothing Then
            Listener.Prefixes.Add("http://+:" & Port & "/")
            Listener.Start()
            Listener.BeginGetContext(Sub(Result) Answer(Listener.EndGetContext(Result), ContentType), Nothing)
        End If
        Try
            Return Server.DownloadTile(X, Y, Zoom, Filename)
        Finally
            Listener.Close()
        End Try
    End Function

    Private Sub Answer(ByVal Context As HttpListenerContext, ByVal ContentType As String)
        RequestedUrl = Context.Request.RawUrl
        Dim Body() As Byte = System.Text.Encoding.ASCII.GetBytes("<html><body>No such tile</body></html>")
        If ContentType = "image/png" Then
            Using Tile As New Bitmap(4, 4), Stream As New MemoryStream()
                Tile.Save(Stream, ImageFormat.Png)
                Body = Stream.ToArray()
            End Using
        End If
        Context.Response.ContentType = ContentType
        Context.Response.OutputStream.Write(Body, 0, Body.Length)
        Context.Response.Close()
    End Sub

    ''' <summary>
    ''' The satellite's X wraps to 5 in the 16-wide grid, its name holds all four labels, and (5 + 3) Mod 4
    ''' picks mirror 0; the map sends plain X and Y, the reversed zoom, and uses mirror (1 + 2) Mod 4.
    ''' </summary>
    <Theory>
    <InlineData(GetType(GoogleSatellite), 21, 3, 3, "http://khm0.google.com/kh?v=33&x=tqrts")>
    <InlineData(GetType(GoogleStreetMap), 5, 2, 1, "http://mt3.google.com/mt?x=1&y=2&zoom=15")>
    Public Sub DownloadTileRequestsTheTileAndSavesTheImage(ByVal ServerType As Type, ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Integer, ByVal Url As String)
        Assert.True(Download(ServerType, X, Y, Zoom, "image/png"))
        Assert.Equal(Url, RequestedUrl)
        Using Tile As Image = Image.FromFile(Filename)
            Assert.Equal(4, Tile.Width)
        End Using
    End Sub

    <Fact>
    Public Sub FailedDownloadsReturnFalseAndWriteNoFile()
        Assert.False(Download(GetType(GoogleSatellite), 5, 2, 1, "text/html"))
        Assert.False(File.Exists(Filename))
        Assert.False(Download(GetType(GoogleStreetMap), 5, 2, 1, Nothing))
        Assert.False(File.Exists(Filename))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(Filename)
    End Sub

End Class
