' Stand-in for the host program that loads tile-server plug-ins: the interface it loads them through.
Public Interface IServer
    Function DownloadTile(ByVal X As Integer, ByVal Y As Integer, ByVal Zoom As Integer, ByVal Filename As String) As Boolean
    ReadOnly Property ImageType() As String
    ReadOnly Property MaximumZoom() As Integer
    ReadOnly Property ServerName() As String
End Interface
