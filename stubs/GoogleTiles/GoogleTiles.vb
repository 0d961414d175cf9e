' Stand-in for Google's tile servers. The plug-ins reach it as their HTTP proxy, so each request keeps
' its google.com URL; it works the tile out of that URL and draws it, or answers a one-line page where
' there is no such tile.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net

Module GoogleTiles

    Sub Main(ByVal Args() As String)
        Dim Listener As New HttpListener()
        Listener.Prefixes.Add("http://+:" & Args(0) & "/")
        Listener.Start()
        Do
            Dim Context As HttpListenerContext = Listener.GetContext()
            Console.WriteLine(Context.Request.RawUrl & " -> " & Answer(Context))
        Loop
    End Sub

    ''' <summary>
    ''' Satellite tiles are asked for by quadrant name, map tiles by X, Y and a zoom counted down from 16.
    ''' Returns what was answered.
    ''' </summary>
    Private Function Answer(ByVal Context As HttpListenerContext) As String
        Dim Query As Specialized.NameValueCollection = Context.Request.QueryString
        Dim X, Y, Zoom As Integer
        Dim Found As Boolean
        Dim Background As Color = Color.SteelBlue
        Dim Format As ImageFormat = ImageFormat.Png
        Dim ContentType As String = "image/png"
        Select Case Context.Request.Url.AbsolutePath
            Case "/kh"
                Found = FromTilename(Query("x"), X, Y, Zoom)
                Background = Color.DarkGreen
                Format = ImageFormat.Jpeg
                ContentType = "image/jpeg"
            Case "/mt"
                Dim ServerZoom As Integer
                Found = Integer.TryParse(Query("x"), X) AndAlso Integer.TryParse(Query("y"), Y) AndAlso Integer.TryParse(Query("zoom"), ServerZoom)
                Zoom = 16 - ServerZoom
                Found = Found AndAlso Zoom >= 0 AndAlso Zoom <= 16 AndAlso
                    X >= 0 AndAlso Y >= 0 AndAlso X < 2 ^ (Zoom + 1) AndAlso Y < 2 ^ (Zoom + 1)
        End Select
        If Not Found Then
            Context.Response.ContentType = "text/html"
            Context.Response.Close(System.Text.Encoding.ASCII.GetBytes("<html><body>There is no such tile.</body></html>"), False)
            Return "no such tile"
        End If
        Dim Label As String = Zoom & " " & X & "," & Y
        Using Tile As New Bitmap(256, 256), Canvas As Graphics = Graphics.FromImage(Tile), Body As New MemoryStream()
            Canvas.Clear(Background)
            Canvas.DrawString(Label, New Font(FontFamily.GenericSansSerif, 24), Brushes.White, 16, 16)
            Tile.Save(Body, Format)
            Context.Response.ContentType = ContentType
            Context.Response.Close(Body.ToArray(), False)
        End Using
        Return ContentType & " " & Label
    End Function

    ''' <summary>
    ''' Reads a name such as "tqrts": after the "t", one label per level from the top, each adding a bit
    ''' to X (r and s are right) and to Y (t and s are lower). Satellite zoom goes up to 18.
    ''' </summary>
    Private Function FromTilename(ByVal Name As String, ByRef X As Integer, ByRef Y As Integer, ByRef Zoom As Integer) As Boolean
        If Name Is Nothing OrElse Not Name.StartsWith("t") OrElse Name.Length < 2 OrElse Name.Length > 20 Then Return False
        Zoom = Name.Length - 2
        For Each Label As Char In Name.Substring(1)
            Dim Quadrant As Integer = "qrts".IndexOf(Label)
            If Quadrant < 0 Then Return False
            X = X * 2 + (Quadrant And 1)
            Y = Y * 2 + Quadrant \ 2
        Next
        Return True
    End Function

End Module
