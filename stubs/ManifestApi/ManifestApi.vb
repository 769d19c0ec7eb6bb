''' <summary>
''' Stand-in for the manifest web API, which can't be had here: a small working replacement on loopback.
'''     mono ManifestApi.exe PORT KEY FOLDER SHIPPER[=yyyy-MM-dd,...] [SHIPPER[=...] ...]
''' It serves the shipper numbers given, each with the ship dates that it asks to be sent again, checks the
''' key in the header Ocp-Apim-Subscription-Key, and keeps each manifest file it receives in FOLDER.
'''     GET  /status                                      200, for the internet check (no key)
'''     GET  /{version}/retransmitquery?shippernumber=S   its clock and the dates asked for S
'''     POST /{version}/manifestfilesubmission            saves ManifestFileB64, decoded, as ManifestFileName
''' It runs until stopped.
''' </summary>
Module ManifestApi
    ReadOnly Shippers As New Dictionary(Of String, String())
    Dim Key As String
    Dim Folder As String

    Sub Main(Args As String())
        Key = Args(1)
        Folder = Args(2)
        Directory.CreateDirectory(Folder)
        For Each Shipper In Args.Skip(3)
            Dim Parts = Shipper.Split("="c)
            Shippers(Parts(0)) = If(Parts.Length > 1, Parts(1).Split(","c), New String() {})
        Next
        Dim Listener As New HttpListener
        Listener.Prefixes.Add($"http://127.0.0.1:{Args(0)}/")
        Listener.Start()
        Console.WriteLine($"Listening on http://127.0.0.1:{Args(0)}/")
        Do
            Dim Context = Listener.GetContext()
            Dim Status As Integer = 200
            Dim Body As JObject
            Try
                Body = Answer(Context.Request, Status)
            Catch ex As Exception
                Status = 500
                Body = Failure(ex.Message)
            End Try
            Dim Bytes = Text.Encoding.UTF8.GetBytes(Body.ToString())
            Context.Response.StatusCode = Status
            Context.Response.ContentType = "application/json"
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Loop
    End Sub

    Function Answer(Request As HttpListenerRequest, ByRef Status As Integer) As JObject
        Dim Route = Request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        If Route = "/status" Then Return New JObject(New JProperty("status", "Available"))
        If Request.Headers("Ocp-Apim-Subscription-Key") <> Key Then
            Status = 401
            Return Failure("Access denied due to a missing or invalid subscription key.")
        End If

        If Route.EndsWith("/retransmitquery") AndAlso Request.HttpMethod = "GET" Then
            Dim Shipper = Request.QueryString("shippernumber")
            If Shipper Is Nothing OrElse Not Shippers.ContainsKey(Shipper) Then Return Failure($"Shipper {Shipper} is not served.")
            Return New JObject(New JProperty("success", True), New JProperty("servertime", Date.Now.ToString("yyyy-MM-ddTHH:mm:ss")),
                               New JProperty("requestmanifestretransmitdates", New JArray(Shippers(Shipper))))
        End If

        If Route.EndsWith("/manifestfilesubmission") AndAlso Request.HttpMethod = "POST" Then
            Dim Submission As JObject
            Using Reader As New StreamReader(Request.InputStream)
                Submission = JObject.Parse(Reader.ReadToEnd())
            End Using
            For Each Field In {"shippernumber", "ShipDate", "ManifestFileName", "ManifestFileB64"}
                If Submission(Field) Is Nothing OrElse Submission(Field).ToString() = "" Then
                    Status = 422
                    Return Failure($"The field {Field} is required.")
                End If
            Next
            Dim File As Byte()
            Try
                File = Convert.FromBase64String(Submission("ManifestFileB64").ToString())
            Catch ex As FormatException
                Status = 422
                Return Failure("ManifestFileB64 is not base64.")
            End Try
            Dim Shipper = Submission("shippernumber").ToString()
            If Not Shippers.ContainsKey(Shipper) Then Return Failure($"Shipper {Shipper} is not served.")
            IO.File.WriteAllBytes(Path.Combine(Folder, Submission("ManifestFileName").ToString()), File)
            Return New JObject(New JProperty("success", True))
        End If

        Status = 404
        Return Failure($"No route {Request.HttpMethod} {Route}.")
    End Function

    Function Failure(Message As String) As JObject
        Return New JObject(New JProperty("success", False), New JProperty("messages", New JArray(Message)))
    End Function
End Module
