''' <summary>
''' Tests the Alneren upload program in two ways: end to end against the local stub server, and
''' through its private HandleApiResponse routine alone. SampleDir copies the sample inputs into a
''' fresh folder and points settings.txt at the port the test's stub listens on. That lets each
''' end-to-end fact use its own port (18191, 18192) without clashing. The theory reaches
''' HandleApiResponse by reflection with a hand-made 400 response and checks the exact text it
''' appends to response.txt.
''' </summary>
Public Class AlnerenTests
    ''' <summary>
    ''' Five ".." steps climb from the test binaries to the solution folder, so this path breaks if
    ''' the build output depth changes.
    ''' </summary>
    Private Shared ReadOnly Sample As String = Path.Combine(BinDir, "..", "..", "..", "..", "..", "004_Alneren", "sample")

    Private Shared Function SampleDir(port As Integer) As String
        Dim dir As String = NewWorkDir()
        For Each f As String In Directory.GetFiles(Sample)
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        ' Only the text ":8091/" is rewritten, so the sample settings must use port 8091 for the
        ' run to reach the stub on the test's port.
        File.WriteAllText(Path.Combine(dir, "settings.txt"), File.ReadAllText(Path.Combine(dir, "settings.txt")).Replace(":8091/", ":" & port & "/"))
        Return dir
    End Function

    <Fact>
    Public Sub UploadsThreeFilesAndRecordsTheRefusedGrnItem()
        Dim dir As String = SampleDir(18191)
        Dim output As String = Nothing
        ' The stub accepts user apiuser with password apipass, and this test expects a token, so
        ' the sample settings must carry those credentials.
        WithStubServer(18191, "apiuser", "apipass", Path.Combine(dir, "store"), Sub() output = RunExe("Alneren.exe", "settings.txt", dir))
        Assert.Contains("stock: 2 entries accepted", output)
        Assert.Contains("invoice: 1 entries accepted", output)
        Dim response As String = File.ReadAllText(Path.Combine(dir, "response.txt"))
        Assert.Contains("GRN Number: GRN-1001", response)
        ' The stub refuses a line whose quantity is not above zero, so only the Leather belt item
        ' is written to response.txt; the accepted Cotton shirt must not appear.
        Assert.Contains("Item Description: Leather belt" & Environment.NewLine & "Error Messages:" & Environment.NewLine & "- quantity must be a number greater than zero", response)
        Assert.DoesNotContain("Cotton shirt", response)
    End Sub

    <Fact>
    Public Sub WrongPasswordStopsAtTheTokenStep()
        Dim dir As String = SampleDir(18192)
        Dim output As String = Nothing
        ' The stub now expects otherpass, so the client's Basic header fails and /token answers
        ' 401; no upload follows and no response.txt is created.
        WithStubServer(18192, "apiuser", "otherpass", Path.Combine(dir, "store"), Sub() output = RunExe("Alneren.exe", "settings.txt", dir))
        Assert.DoesNotContain("Request completed", output)
        Assert.False(File.Exists(Path.Combine(dir, "response.txt")))
    End Sub

    <Theory>
    <InlineData("grn", "[{""grn_number"":""G1"",""grn_date"":""d1"",""invoice_number"":""I1"",""invoice_date"":""d2"",""items"":[{""item_desc"":""ok"",""response_message"":[]},{""item_desc"":""X"",""response_message"":[""bad qty"",""no price""]}]}]",
        "GRN Number: G1|GRN Date: d1|Invoice Number: I1|Invoice Date: d2|Item Description: X|Error Messages:|- bad qty|- no price|----------------------------------------|")>
    <InlineData("invoice", "[{""invoice_no"":""S1"",""invoice_date"":""d1"",""items"":[{""article_description"":""Y"",""response_message"":[""bad""]}]}]",
        "Invoice Number: S1|Invoice Date: d1|Item Description: Y|Error Messages:|- bad|----------------------------------------|")>
    <InlineData("STOCK", "[{""customer_code"":""C1"",""article_description"":""Z"",""response_message"":[""bad""]},{""customer_code"":""C2"",""article_description"":""W""}]",
        "Customer Code: C1|Article Description: Z|Error Messages:|- bad|----------------------------------------|")>
    Public Sub HandleApiResponseAppendsOneBlockPerRefusedItem(apitype As String, body As String, expected As String)
        Dim file1 As String = Path.Combine(NewWorkDir(), "response.txt")
        File.WriteAllText(file1, "earlier" & Environment.NewLine)
        Dim response As New HttpResponseMessage(Net.HttpStatusCode.BadRequest) With {.Content = New StringContent(body)}
        Dim moduleType As Type = Type.GetType("Alneren.module1, Alneren")
        DirectCast(CallPrivate(moduleType, "HandleApiResponse", response, apitype, file1), Task).Wait()
        ' Newlines are mapped to "|" to compare the whole file as one string. The leading
        ' "earlier" line proves the routine appends rather than overwrites. In the STOCK case the
        ' second entry has no response_message and produces no block. The upper-case apitype still
        ' gives the stock layout.
        Assert.Equal("earlier|" & expected, File.ReadAllText(file1).Replace(Environment.NewLine, "|"))
    End Sub
End Class
