' Configures the base downloader for PNG street tiles up to zoom 16 and replaces its request: the
' tile is addressed by x, y and an inverted zoom as query parameters instead of a quadrant name.
' Wrapping, host choice and saving the image when the response holds one work as in the base
' class.
Imports System
Imports System.Drawing
Imports System.IO
Imports System.Net

Public Class GoogleStreetMap : Inherits Google

    Public Sub New()
        BaseImageType = ".PNG"
        ' The zoom inversion in DownloadTile reads MaximumZoom, so it relies on this value.
        BaseMaximumZoom = 16
        BaseServerName = "GoogleStreetMap"
        BaseURL0 = "http://mt0.google.com/mt?x="
        BaseURL1 = "http://mt1.google.com/mt?x="
        BaseURL2 = "http://mt2.google.com/mt?x="
        BaseURL3 = "http://mt3.google.com/mt?x="
    End Sub

    Public Overrides Function DownloadTile(ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Integer, ByVal Filename As String) As Boolean
        ' For Zoom 2, X 5, Y 9: the grid is 8 wide, X stays 5 and Y becomes 1, giving the key
        ' 5&y=1&zoom=14 and host index (5 + 1) Mod 4 = 2.
        Dim Matrixwidth As Integer = 2 ^ (Zoom + 1)
        X = X Mod Matrixwidth
        Y = Y Mod Matrixwidth

        ' Minus binds tighter than &, so MaximumZoom - Zoom is computed before joining. The server's
        ' zoom runs the other way: Zoom 0 sends 16 and Zoom 16 sends 0.
        Dim TileKey As String = X & "&y=" & Y & "&zoom=" & MaximumZoom - Zoom
        Dim ServerIndex As Integer = (X + Y) Mod 4
        Dim ServerURL As String = URL(ServerIndex) & TileKey
        Try
            Dim Request As HttpWebRequest = CType(WebRequest.Create(ServerURL), HttpWebRequest)
            Request.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0;Windows NT 5.1"
            Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                ' Anything but an image response, or any exception, returns False and leaves no
                ' file.
                If Response.ContentType.IndexOf("image") > -1 Then
                    Using Tileimage As Image = Image.FromStream(Response.GetResponseStream)
                        Tileimage.Save(Filename)
                    End Using
                    DownloadTile = True
                Else
                    DownloadTile = False
                End If
            End Using
        Catch ex As System.Exception
            DownloadTile = False
        End Try
    End Function 'DownloadTile

End Class 'GoogleStreetMap
