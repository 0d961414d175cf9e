' Downloads map tiles from four base URLs and saves each one as an image file, as the shared base
' for concrete tile sources. A subclass constructor fills the URLs, image type, server name and
' maximum zoom through the protected Base properties, and the public read-only properties expose
' them. DownloadTile wraps X and Y into the grid for the zoom, turns them into a quadrant name
' with Tilename, picks a URL from X + Y and writes the returned image to the file.
Imports TileServer
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Net
Imports System.IO

Public MustInherit Class Google
    Implements IServer

    'Google uses 4 servers for its tiles.
    'Each of the server types, has a dedicated base url.
    Protected ImageTypeValue As String
    Protected MaximumZoomValue As Integer
    Protected ServerNameValue As String
    ''' <summary>
    ''' Four entries, indexes 0 to 3, matching the Mod 4 in DownloadTile; an entry never set stays
    ''' Nothing.
    ''' </summary>
    Protected URL(3) As String

    'The Google server stores each zoom level separately.
    'Every tile name starts with "t", followed by one quadrant label per zoom level,
    'from the top level down.  q, r, t and s label the quadrants of the fold:
    '    q r
    '    t s
    'e.g., `r' represents the top right hand quadrant.

    Protected Function Tilename(ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Integer) As String

        ' Each pass appends one letter and, for the right or lower half, subtracts Halfwidth so
        ' the next level works inside the chosen quadrant; Zoom + 1 letters result, and a negative
        ' Zoom leaves just t. For Zoom 1, X 3, Y 0: Halfwidth 2 gives r and X 1, then Halfwidth 1
        ' gives r and X 0, so the name is trr.
        Dim Prefix As String = "t"
        For RemainingZoomLevels As Integer = Zoom To 0 Step -1
            Dim Halfwidth As Integer = 2 ^ RemainingZoomLevels
            If X < Halfwidth Then
                If Y < Halfwidth Then
                    Prefix &= "q"
                Else
                    Prefix &= "t"
                    Y -= Halfwidth
                End If
            Else
                If Y < Halfwidth Then
                    Prefix &= "r"
                Else
                    Prefix &= "s"
                    Y -= Halfwidth
                End If
                X -= Halfwidth
            End If
        Next RemainingZoomLevels

        'return the quadrant labels of the fold - the tile name.  ("tqrs", for example)
        Return Prefix
    End Function 'Tilename

#Region "IServer Interface Implementation"

    Public Overridable Function DownloadTile(ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Integer, ByVal Filename As String) As Boolean Implements IServer.DownloadTile
        ' The grid is 2 ^ (Zoom + 1) tiles wide, twice the first Halfwidth in Tilename, so Mod
        ' wraps coordinates past an edge; at Zoom 1 the width is 4 and X 5 becomes 1.
        Dim Matrixwidth As Integer = 2 ^ (Zoom + 1)
        X = X Mod Matrixwidth
        Y = Y Mod Matrixwidth

        Dim TileKey As String = Tilename(X, Y, Zoom)
        ' Tilename takes X and Y ByVal, so these are still the wrapped values; X 3, Y 0 picks
        ' URL(3).
        Dim ServerIndex As Integer = (X + Y) Mod 4
        Dim ServerURL As String = URL(ServerIndex) & TileKey
        Try
            Dim Request As HttpWebRequest = CType(WebRequest.Create(ServerURL), HttpWebRequest)
            Request.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0;Windows NT 5.1"
            Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                ' A response whose content type lacks image writes nothing, and any exception
                ' while requesting, decoding or saving also returns False.
                If Response.ContentType.IndexOf("image") > -1 Then
                    Using Tileimage As Image = Image.FromStream(Response.GetResponseStream())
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

    Public ReadOnly Property ImageType() As String Implements IServer.ImageType
        Get
            Return ImageTypeValue
        End Get
    End Property

    Public ReadOnly Property MaximumZoom() As Integer Implements IServer.MaximumZoom
        Get
            Return MaximumZoomValue
        End Get
    End Property

    Public ReadOnly Property ServerName() As String Implements IServer.ServerName
        Get
            Return ServerNameValue
        End Get
    End Property

#End Region 'IServer Interface Implementation


    ''' <summary>
    ''' The tile key is appended straight after the base URL, so each URL must end where the key
    ''' begins.
    ''' </summary>
    Protected Property BaseURL0() As String
        Get
            Return URL(0)
        End Get
        Set(ByVal Value As String)
            URL(0) = Value
        End Set
    End Property

    Protected Property BaseURL1() As String
        Get
            Return URL(1)
        End Get
        Set(ByVal Value As String)
            URL(1) = Value
        End Set
    End Property

    Protected Property BaseURL2() As String
        Get
            Return URL(2)
        End Get
        Set(ByVal Value As String)
            URL(2) = Value
        End Set
    End Property

    Protected Property BaseURL3() As String
        Get
            Return URL(3)
        End Get
        Set(ByVal Value As String)
            URL(3) = Value
        End Set
    End Property

    Protected Property BaseImageType() As String
        Get
            Return ImageTypeValue
        End Get
        Set(ByVal Value As String)
            ImageTypeValue = Value
        End Set
    End Property

    Protected Property BaseServerName() As String
        Get
            Return ServerNameValue
        End Get
        Set(ByVal Value As String)
            ServerNameValue = Value
        End Set
    End Property

    Protected Property BaseMaximumZoom() As Integer
        Get
            Return MaximumZoomValue
        End Get
        Set(ByVal Value As Integer)
            MaximumZoomValue = Value
        End Set
    End Property

End Class 'Google
