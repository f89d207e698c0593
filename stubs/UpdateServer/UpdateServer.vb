' STAND-IN: not the program's update server. A small HTTP server on 127.0.0.1 that answers the
' requests the update check makes, as the proxy named by http_proxy: for any host it serves the file
' at the request's path from a folder, by default "site" beside this program, which holds
' Applications/TS/Control.txt offering the same version as the program (so a start is quiet).
' To offer another version, serve another folder holding its own Control.txt and
' Downloads/<name>.zip.
'   UpdateServer.exe [port (default 8321)] [folder]

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module UpdateServer

    Sub Main(args As String())
        Dim nPort As Integer = If(args.Length > 0, CInt(args(0)), 8321)
        Dim sFolder As String = If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site"))
        Console.WriteLine("Update server stand-in on 127.0.0.1:" & Start(nPort, sFolder) & ", serving " & sFolder)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Serves sFolder on a background thread; port 0 takes a free port. Returns the port.</summary>
    Public Function Start(nPort As Integer, sFolder As String) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, nPort)
        listener.Start()
        Dim t As New Thread(Sub() Serve(listener, Path.GetFullPath(sFolder))) With {.IsBackground = True}
        t.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(listener As TcpListener, sFolder As String)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Respond(client.GetStream, sFolder)
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

    Private Sub Respond(stream As NetworkStream, sFolder As String)
        Dim reader As New StreamReader(stream, Encoding.ASCII)
        Dim sRequest() As String = (reader.ReadLine() & "").Split(" "c)
        Do While reader.ReadLine() <> ""
        Loop
        ' A proxy request names the whole URL ("GET http://host/path HTTP/1.1"), a direct one the path.
        Dim sPath As String = If(sRequest.Length > 1, sRequest(1), "/")
        If Uri.IsWellFormedUriString(sPath, UriKind.Absolute) Then sPath = New Uri(sPath).AbsolutePath
        Dim sFile As String = Path.GetFullPath(Path.Combine(sFolder, Uri.UnescapeDataString(sPath).TrimStart("/"c)))

        Dim body() As Byte, sStatus As String
        If sFile.StartsWith(sFolder & Path.DirectorySeparatorChar) AndAlso File.Exists(sFile) Then
            body = File.ReadAllBytes(sFile)
            sStatus = "200 OK"
        Else
            body = Encoding.ASCII.GetBytes("Not found")
            sStatus = "404 Not Found"
        End If
        Dim header() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 " & sStatus & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
        stream.Write(header, 0, header.Length)
        stream.Write(body, 0, body.Length)
    End Sub

End Module
