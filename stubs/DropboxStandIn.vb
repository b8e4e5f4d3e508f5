''' <summary>
''' Stand-in for Dropbox's content server, for this machine where Dropbox can't be reached. It
''' answers POST /2/files/download with the bytes of a file under one folder, for the one access
''' token it is given: 401 for another token, 400 for a Dropbox-API-Arg without a path, 409 for a
''' path with no file. It reads HTTP itself, as HttpListener refuses a POST without a
''' Content-Length, which is how HttpWebRequest sends this download.
''' </summary>
Public Class DropboxStandIn
    Private ReadOnly Folder As String
    Private ReadOnly AccessToken As String

    Public Sub New(folder As String, accessToken As String)
        Me.Folder = folder
        Me.AccessToken = accessToken
    End Sub

    Public Sub Serve(client As TcpClient)
        Using client
            Dim stream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim requestLine = reader.ReadLine()
            Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Do
                Dim line = reader.ReadLine()
                If String.IsNullOrEmpty(line) Then Exit Do
                Dim colon = line.IndexOf(":"c)
                headers(line.Substring(0, colon)) = line.Substring(colon + 1).Trim()
            Loop
            Dim status = 200
            Dim content = Download(requestLine, headers, status)
            Dim head = String.Format("HTTP/1.1 {0} {1}{2}Content-Type: application/octet-stream{2}Content-Length: {3}{2}Connection: close{2}{2}",
                                     status, CType(status, HttpStatusCode), vbCrLf, content.Length)
            Dim bytes = Encoding.ASCII.GetBytes(head).Concat(content).ToArray()
            stream.Write(bytes, 0, bytes.Length)
        End Using
    End Sub

    Private Function Download(requestLine As String, headers As Dictionary(Of String, String), ByRef status As Integer) As Byte()
        Dim value As String = Nothing
        If requestLine Is Nothing OrElse Not requestLine.StartsWith("POST /2/files/download ") Then
            status = 404
        ElseIf Not headers.TryGetValue("Authorization", value) OrElse value <> "Bearer " & AccessToken Then
            status = 401
        Else
            Dim path As String
            Try
                path = JsonDocument.Parse(headers("Dropbox-API-Arg")).RootElement.GetProperty("path").GetString()
            Catch ex As Exception
                status = 400
                Return {}
            End Try
            Dim file = IO.Path.Combine(Folder, path.TrimStart("/"c))
            If IO.File.Exists(file) Then Return IO.File.ReadAllBytes(file)
            status = 409
        End If
        Return {}
    End Function
End Class
