' STAND-IN: replaces the remote web services that the project posts to, bound to 127.0.0.1 only.
' - the token service and the stock, GRN and invoice upload services of 004_Alneren
'   (POST /token, /stock, /grn, /invoice);
' - the DDP file-upload service of 002_WindowsService1 (POST /api/FileUpload/DDPFileUpload).
' Start: StubServer.exe <port> <user> <password> <store folder>
Module StubServer
    Private ReadOnly Tokens As New HashSet(Of String)
    Private User As String, Password As String, Store As String

    Sub Main(args As String())
        User = args(1) : Password = args(2) : Store = args(3)
        Directory.CreateDirectory(Store)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("stub server listening on 127.0.0.1:" & args(0))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200, body As String
            Try
                Dim text As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                Select Case ctx.Request.Url.AbsolutePath.ToLower()
                    Case "/token" : body = IssueToken(ctx.Request, text, status)
                    Case "/stock", "/grn", "/invoice" : body = CheckUpload(ctx.Request, text, status)
                    Case "/api/fileupload/ddpfileupload" : body = StoreDdp(text, status)
                    Case Else : status = 404 : body = """not found"""
                End Select
            Catch ex As Exception
                status = 400 : body = JsonConvertString("malformed request: " & ex.Message)
            End Try
            Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.Url.AbsolutePath & " -> " & status)
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Private Function JsonConvertString(s As String) As String
        Return New JValue(s).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ' Client-credentials grant with Basic authentication.
    Private Function IssueToken(req As HttpListenerRequest, form As String, ByRef status As Integer) As String
        Dim expected As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(User & ":" & Password))
        If req.Headers("Authorization") <> expected Then status = 401 : Return "{""error"":""invalid_client""}"
        If Not form.Split("&"c).Contains("grant_type=client_credentials") Then status = 400 : Return "{""error"":""unsupported_grant_type""}"
        Dim token As String = Guid.NewGuid().ToString("N")
        SyncLock Tokens : Tokens.Add(token) : End SyncLock
        Return "{""access_token"":""" & token & """,""token_type"":""Bearer"",""expires_in"":3600}"
    End Function

    ' Messages for one stock, GRN or invoice line: a description and a quantity above zero.
    Private Function ItemErrors(item As JToken, descField As String) As JArray
        Dim errors As New JArray()
        If String.IsNullOrWhiteSpace(CStr(item(descField))) Then errors.Add(descField & " is required")
        Dim qty As Decimal
        If Not Decimal.TryParse(CStr(item("quantity")), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, qty) OrElse qty <= 0 Then
            errors.Add("quantity must be a number greater than zero")
        End If
        Return errors
    End Function

    ' Checks every entry; answers 200 when all pass, else 400 with the refused entries in the
    ' shapes the client reads.
    Private Function CheckUpload(req As HttpListenerRequest, text As String, ByRef status As Integer) As String
        Dim auth As String = req.Headers("Authorization")
        Dim known As Boolean
        SyncLock Tokens : known = auth IsNot Nothing AndAlso auth.StartsWith("Bearer ") AndAlso Tokens.Contains(auth.Substring(7)) : End SyncLock
        If Not known Then status = 401 : Return "{""error"":""invalid_token""}"
        Dim kind As String = req.Url.AbsolutePath.Trim("/"c).ToLower()
        Dim entries As JArray = JArray.Parse(text)
        Dim refused As New JArray()
        For Each entry As JToken In entries
            If kind = "stock" Then
                Dim errors As JArray = ItemErrors(entry, "article_description")
                If String.IsNullOrWhiteSpace(CStr(entry("customer_code"))) Then errors.Add("customer_code is required")
                If errors.Count > 0 Then refused.Add(New JObject(New JProperty("customer_code", entry("customer_code")), New JProperty("article_description", entry("article_description")), New JProperty("response_message", errors)))
            Else
                Dim descField As String = If(kind = "grn", "item_desc", "article_description")
                Dim badItems As New JArray()
                For Each item As JToken In entry("items")
                    Dim errors As JArray = ItemErrors(item, descField)
                    If errors.Count > 0 Then badItems.Add(New JObject(New JProperty(descField, item(descField)), New JProperty("response_message", errors)))
                Next
                If badItems.Count > 0 Then
                    Dim copy As New JObject()
                    For Each key As String In If(kind = "grn", {"grn_number", "grn_date", "invoice_number", "invoice_date"}, {"invoice_no", "invoice_date"})
                        copy(key) = entry(key)
                    Next
                    copy("items") = badItems
                    refused.Add(copy)
                End If
            End If
        Next
        If refused.Count > 0 Then status = 400 : Return refused.ToString(Newtonsoft.Json.Formatting.None)
        Return JsonConvertString(kind & ": " & entries.Count & " entries accepted")
    End Function

    ' Stores each uploaded archive under the store folder as <UserID>_<n>.rar.
    Private Function StoreDdp(text As String, ByRef status As Integer) As String
        Dim list As JArray = JArray.Parse(text)
        Dim names As New List(Of String)
        For Each entry As JToken In list
            For Each field As String In {"DeveloperID", "UserID", "Password", "Content"}
                If String.IsNullOrWhiteSpace(CStr(entry(field))) Then status = 400 : Return JsonConvertString(field & " is required")
            Next
            Dim content As Byte() = Convert.FromBase64String(CStr(entry("Content")))
            Dim name As String = Path.Combine(Store, CStr(entry("UserID")) & "_" & DateTime.Now.ToString("yyyyMMddHHmmssfff") & ".rar")
            File.WriteAllBytes(name, content)
            names.Add(Path.GetFileName(name) & " (" & content.Length & " bytes)")
        Next
        Return JsonConvertString("uploaded " & String.Join(", ", names))
    End Function
End Module
