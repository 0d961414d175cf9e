' Stand-in for the host program that loads tile-server plug-ins: it loads a plug-in assembly,
' lists its servers, and downloads one tile through the server named.
Imports System.IO
Imports System.Reflection

Module Host

    Sub Main(ByVal Args() As String)
        Dim Servers As New List(Of IServer)
        For Each PluginType As Type In Assembly.LoadFrom(Args(0)).GetExportedTypes()
            If GetType(IServer).IsAssignableFrom(PluginType) AndAlso Not PluginType.IsAbstract Then
                Servers.Add(CType(Activator.CreateInstance(PluginType), IServer))
            End If
        Next
        If Args.Length = 6 Then
            For Each Server As IServer In Servers
                If Server.ServerName = Args(1) Then
                    Dim Filename As String = Path.Combine(Args(5), Server.ServerName & "_" & Args(4) & "_" & Args(2) & "_" & Args(3) & Server.ImageType)
                    If Server.DownloadTile(CInt(Args(2)), CInt(Args(3)), CInt(Args(4)), Filename) Then
                        Console.WriteLine(Filename)
                    Else
                        Console.WriteLine("The download failed: " & Filename)
                    End If
                    Return
                End If
            Next
        End If
        For Each Server As IServer In Servers
            Console.WriteLine(Server.ServerName & " " & Server.ImageType & " " & Server.MaximumZoom)
        Next
    End Sub

End Module
