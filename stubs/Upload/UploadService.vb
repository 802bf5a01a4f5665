' Stand-in for the upload service: an OAuth client-credentials token endpoint and the W-2 upload,
' which stores each upload under the name that its Intuit_upload_filename header gives.
' Usage: Upload.exe <port> <client id> <client secret> <folder>
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web

Module UploadService
    Sub Main(ByVal args() As String)
        Dim tokens As New HashSet(Of String)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Upload stand-in listening on 127.0.0.1:" & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext
            Dim request As HttpListenerRequest = context.Request
            Dim body As New MemoryStream
            request.InputStream.CopyTo(body)
            Dim status As Integer = 401
            Dim json As String = "{""error"":""unauthorized""}"
            If request.HttpMethod = "POST" And request.Url.AbsolutePath = "/oauth2/v1/tokens/bearer" Then
                Dim form = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(body.ToArray))
                If form("grant_type") = "client_credentials" And form("client_id") = args(1) And form("client_secret") = args(2) Then
                    Dim token As String = Guid.NewGuid.ToString("N")
                    tokens.Add(token)
                    status = 200
                    json = "{""access_token"":""" & token & """,""token_type"":""bearer"",""expires_in"":3600}"
                End If
            ElseIf request.HttpMethod = "POST" And request.Url.AbsolutePath = "/v2/tax/store/w2/efw2" Then
                Dim authorization As String = If(request.Headers("Authorization"), "")
                If authorization.StartsWith("Bearer ") AndAlso tokens.Contains(authorization.Substring(7)) Then
                    Dim fileName As String = Path.GetFileName(request.Headers("Intuit_upload_filename"))
                    File.WriteAllBytes(Path.Combine(args(3), fileName), body.ToArray)
                    status = 200
                    json = "{""status"":""stored"",""fileName"":""" & fileName & """}"
                End If
            End If
            Console.WriteLine(request.HttpMethod & " " & request.Url.PathAndQuery & " " & status)
            Dim answer As Byte() = Encoding.UTF8.GetBytes(json)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(answer, 0, answer.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
