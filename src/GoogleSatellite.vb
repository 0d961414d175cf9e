''' <summary>
''' Configures the base downloader for JPEG satellite tiles up to zoom 18, using four hosts whose
''' URLs end in x= so the quadrant name follows.
''' </summary>
Public Class GoogleSatellite : Inherits Google

    Public Sub New()
        BaseImageType = ".JPG"
        BaseMaximumZoom = 18
        BaseServerName = "GoogleSatellite"
        BaseURL0 = "http://khm0.google.com/kh?v=33&x="
        BaseURL1 = "http://khm1.google.com/kh?v=33&x="
        BaseURL2 = "http://khm2.google.com/kh?v=33&x="
        BaseURL3 = "http://khm3.google.com/kh?v=33&x="
    End Sub

End Class 'GoogleSatellite
