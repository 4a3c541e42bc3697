' Reads a pipe-separated settings file named on the command line, then posts three JSON files one
' after another to their web services, each time first getting a client-credentials token with
' Basic authentication. Main splits the settings and calls CallApi once per upload type, waiting
' for each call to finish before starting the next. CallApi picks the target URL from the type,
' sends the minified JSON with the bearer token and shows a message box with the outcome. On a
' rejected upload it passes the response to HandleApiResponse, which appends per-item error
' messages to the shared response file. Exceptions inside an upload end in a message box and do
' not stop the later uploads.
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Module module1
    ''' <summary>
    ''' Marks the entry point as single-threaded apartment; the message boxes below run on this
    ''' thread.
    ''' </summary>
    <STAThread>
    Sub Main()

        Dim Args As String() = Environment.GetCommandLineArgs()
        ' GetCommandLineArgs puts the executable path in Args(0), so Args(1) is the first user
        ' argument; with no argument this throws and no upload runs.
        Dim settingsFile As String = Args(1).Trim()
        Dim settingsText = File.ReadAllText(settingsFile)
        ' The settings must hold at least eleven fields in this order, or the indexing below
        ' throws; fields are not trimmed, so a trailing newline in the file stays part of the last
        ' URL.
        Dim values As String() = settingsText.Split("|"c)
        Dim userName As String = values(0)
        Dim password As String = values(1)
        Dim responsefile As String = values(2)
        Dim customerCode As String = values(3)
        Dim stockFile As String = values(4)
        Dim invoiceFile As String = values(5)
        Dim grnFile As String = values(6)
        Dim tokenUrl As String = values(7)
        Dim stockUrl As String = values(8)
        Dim invUrl As String = values(9)
        Dim grnUrl As String = values(10)

        ' Each Wait blocks until that upload finishes, so the three requests run strictly in this
        ' order and append to the response file in this order. customerCode fills CallApi's last
        ' parameter, so it is sent as a header whenever it is non-empty.
        CallApi(userName, password, stockFile, "stock", responsefile, tokenUrl, stockUrl, invUrl, grnUrl, customerCode).Wait()
        CallApi(userName, password, grnFile, "grn", responsefile, tokenUrl, stockUrl, invUrl, grnUrl, customerCode).Wait()
        CallApi(userName, password, invoiceFile, "invoice", responsefile, tokenUrl, stockUrl, invUrl, grnUrl, customerCode).Wait()

    End Sub

    ''' <summary>
    ''' Every call builds its own HttpClient and fetches a fresh token, so no token or connection
    ''' state is shared between the three uploads.
    ''' </summary>
    Private Async Function CallApi(username As String, password As String, sourcejson As String, apitype As String, responsefile As String, tokenurl As String, stockurl As String, invurl As String, grnurl As String, Optional customercode As String = "") As Task
        Dim client As New HttpClient()
        Dim request As HttpRequestMessage = Nothing

        Try
            ' Step 1: Retrieve token with Basic Authentication
            Dim jsonInput As String = File.ReadAllText(sourcejson)
            ' The source file must contain a top-level JSON array; anything else throws here,
            ' before any token request, and ends in the final catch.
            Dim parsedJson As JArray = JArray.Parse(jsonInput)
            Dim jsonContent As String = parsedJson.ToString(Formatting.None)
            Dim tokenRequest As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Post, tokenurl)
            ' Example: user "a" and password "b" give "a:b", which encodes to "YTpi" and is sent
            ' as "Basic YTpi".
            Dim authInfo As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes($"{username}:{password}"))
            tokenRequest.Headers.Add("Authorization", $"Basic {authInfo}")

            Dim tokenFormData As New List(Of KeyValuePair(Of String, String)) From {
        New KeyValuePair(Of String, String)("grant_type", "client_credentials")
    }
            Dim tokenFormContent As New FormUrlEncodedContent(tokenFormData)
            tokenFormContent.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/x-www-form-urlencoded")
            tokenRequest.Content = tokenFormContent

            Dim tokenResponse As HttpResponseMessage = Await client.SendAsync(tokenRequest)
            ' A non-success token response throws HttpRequestException here, so the upload is
            ' never attempted.
            tokenResponse.EnsureSuccessStatusCode()

            Dim tokenResponseBody As String = Await tokenResponse.Content.ReadAsStringAsync()
            Dim tokenResponseObject As JObject = JObject.Parse(tokenResponseBody)
            ' If the token body has no access_token, the indexer yields Nothing and ToString
            ' throws, which the general catch reports.
            Dim accessToken As String = tokenResponseObject("access_token").ToString()

            ' Step 2: Determine the URL based on apitype
            Dim fileUrl As String = String.Empty
            ' Lowercasing makes the type match case-insensitive; an unknown type throws only after
            ' a token has already been fetched.
            Select Case apitype.ToLower()
                Case "grn"
                    fileUrl = grnurl
                Case "stock"
                    fileUrl = stockurl
                Case "invoice"
                    fileUrl = invurl
                Case Else
                    Throw New ArgumentException("Invalid apitype specified.")
            End Select

            ' Step 3: Use token to call another API
            request = New HttpRequestMessage(HttpMethod.Post, fileUrl)
            request.Headers.Add("Authorization", $"Bearer {accessToken}")
            ' The header is added only for a non-empty value, so an empty customer-code field sends
            ' no customer-code header.
            If Not String.IsNullOrEmpty(customercode) Then
                request.Headers.Add("customer-code", customercode)
            End If
            request.Content = New StringContent(jsonContent, System.Text.Encoding.UTF8, "application/json")

            Dim response As HttpResponseMessage = Await client.SendAsync(request)

            ' Only the failure branch writes to the response file; a success shows the body on the
            ' console and a message box.
            If response.IsSuccessStatusCode Then
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                Console.WriteLine("Request completed successfully.")
                Console.WriteLine($"Response: {responseBody}")

                MsgBox(apitype + " Request completed successfully.", vbOKOnly)
            Else
                Dim errorMessage As String = Await response.Content.ReadAsStringAsync()

                MsgBox(apitype + " error occurs plz check " + errorMessage + " " + responsefile, vbOKOnly)

                ' Call the error handling function
                Await HandleApiResponse(response, apitype, responsefile)
            End If

        Catch ex As HttpRequestException
            MsgBox(apitype + " Error occurred. Please check." + ex.Message, vbOKOnly)
        Catch ex As TaskCanceledException
            MsgBox(apitype + " Error occurred. Please check." + ex.Message, vbOKOnly)
        Catch ex As Exception
            MsgBox(apitype + " Error occurred. Please check." + ex.Message, vbOKOnly)
        Finally
            request?.Dispose()
            client.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the error body of a failed upload and appends one block per rejected item; successful
    ''' responses pass through without writing anything.
    ''' </summary>
    Public Async Function HandleApiResponse(response As HttpResponseMessage, apitype As String, filePath As String) As Task
        If Not response.IsSuccessStatusCode Then
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()
            ' The error body must be a JSON array of entries; otherwise parsing throws, CallApi's
            ' catch shows the message, and nothing is written.
            Dim jsonResponse As JArray = JArray.Parse(responseContent)

            ' Append mode creates the file if it is missing and keeps earlier content, so
            ' rejections from all three types and from past runs accumulate.
            Using writer As New StreamWriter(filePath, True)
                For Each item As JToken In jsonResponse
                    Dim apiTypeLower As String = apitype.ToLower()
                    Select Case apiTypeLower
                        Case "grn"
                            Dim grnNumber As String = item("grn_number")?.ToString()
                            Dim grnDate As String = item("grn_date")?.ToString()
                            Dim invoiceNumber As String = item("invoice_number")?.ToString()
                            Dim invoiceDate As String = item("invoice_date")?.ToString()
                            ' GRN and invoice entries nest their items in an "items" array; when
                            ' it is missing, the loop throws and no blocks are written for the
                            ' rest of the response.
                            Dim itemsList As JArray = item("items")

                            For Each itemte As JToken In itemsList
                                Dim itemDesc As String = itemte("item_desc")?.ToString()
                                Dim responseMessages As JArray = itemte("response_message")

                                ' Items with no or empty response_message are skipped. Example: an
                                ' entry with items X ["bad qty"] and Y [] writes one block, for X
                                ' only.
                                If responseMessages IsNot Nothing AndAlso responseMessages.Count > 0 Then
                                    writer.WriteLine($"GRN Number: {grnNumber}")
                                    writer.WriteLine($"GRN Date: {grnDate}")
                                    writer.WriteLine($"Invoice Number: {invoiceNumber}")
                                    writer.WriteLine($"Invoice Date: {invoiceDate}")
                                    writer.WriteLine($"Item Description: {itemDesc}")
                                    writer.WriteLine("Error Messages:")
                                    For Each messageItem In responseMessages
                                        ' A string message prints without quotes, one per line,
                                        ' each with a dash prefix.
                                        writer.WriteLine($"- {messageItem}")
                                    Next
                                    ' A row of 40 dashes closes each block so entries stay apart
                                    ' in the appended file.
                                    writer.WriteLine(New String("-"c, 40))
                                End If
                            Next

                        Case "invoice"
                            ' Invoice rejections use invoice_no rather than the grn case's
                            ' invoice_number; missing fields print as empty text through the
                            ' null-conditional ToString.
                            Dim invoiceNumber As String = item("invoice_no")?.ToString()
                            Dim invoiceDate As String = item("invoice_date")?.ToString()
                            Dim itemsList As JArray = item("items")

                            For Each itemte As JToken In itemsList
                                Dim articleDesc As String = itemte("article_description")?.ToString()
                                Dim responseMessages As JArray = itemte("response_message")

                                If responseMessages IsNot Nothing AndAlso responseMessages.Count > 0 Then
                                    writer.WriteLine($"Invoice Number: {invoiceNumber}")
                                    writer.WriteLine($"Invoice Date: {invoiceDate}")
                                    writer.WriteLine($"Item Description: {articleDesc}")
                                    writer.WriteLine("Error Messages:")
                                    For Each messageItem In responseMessages
                                        writer.WriteLine($"- {messageItem}")
                                    Next
                                    writer.WriteLine(New String("-"c, 40))
                                End If
                            Next

                        Case "stock"
                            ' Extract particular fields from the JSON response for the "stock" type
                            Dim customerCode As String = item("customer_code")?.ToString()
                            Dim articleDescription As String = item("article_description")?.ToString()
                            ' Stock entries are flat: the messages sit on the entry itself, so
                            ' each rejected entry writes exactly one block.
                            Dim responseMessages As JArray = item("response_message")

                            ' Write extracted information to the file
                            If responseMessages IsNot Nothing AndAlso responseMessages.Count > 0 Then
                                writer.WriteLine($"Customer Code: {customerCode}")
                                writer.WriteLine($"Article Description: {articleDescription}")
                                writer.WriteLine("Error Messages:")
                                For Each messageItem In responseMessages
                                    writer.WriteLine($"- {messageItem}")
                                Next
                                writer.WriteLine(New String("-"c, 40))
                            End If

                    End Select
                Next
            End Using
        End If
    End Function

End Module
