''' <summary>
''' Tests the Csv2Json converter both as a whole program and through single JSONClass methods. The
''' GSTR-1 job (argument "0") and the e-way job (argument "1") run the executable on copies of the
''' sample CSVs, sometimes edited first. The checks are against fragments of the JSON written, or
''' the messages printed when the run stops. Converter() builds a JSONClass whose private control
''' table is filled by reflection, so that single generators can be fed small DataTables made by
''' Table().
''' </summary>
Public Class Csv2JsonTests
    ''' <summary>
    ''' Five ".." steps climb from the test binaries to the solution folder; the path depends on the
    ''' build output depth.
    ''' </summary>
    Private Shared ReadOnly Sample As String = Path.Combine(BinDir, "..", "..", "..", "..", "..", "001_Csv2Json", "sample")

    ''' <summary>A working folder holding the control table and the sample section CSVs.</summary>
    Private Shared Function SampleDir() As String
        Dim dir As String = NewWorkDir()
        ' The control table Csv2Json.csv is taken from the test output folder, not from the sample
        ' folder.
        File.Copy(Path.Combine(BinDir, "Csv2Json.csv"), Path.Combine(dir, "Csv2Json.csv"))
        For Each f As String In Directory.GetFiles(Sample)
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)))
        Next
        Return dir
    End Function

    ''' <summary>A JSONClass whose control table is loaded from Csv2Json.csv as GSTR1_To_Json loads it.</summary>
    Private Shared Function Converter() As Csv2Json.JSONClass
        Dim json As New Csv2Json.JSONClass
        ' The first data row of the control file holds the real column names, so each column is
        ' renamed from row 0; that row itself stays in the table.
        Dim control As DataTable = json.ConvertToDt(Path.Combine(BinDir, "Csv2Json.csv"), ",")
        For Each col As DataColumn In control.Columns
            col.ColumnName = control.Rows(0).Item(col.Ordinal).ToString
        Next
        ' GetField returns Nothing if the field name is wrong, and SetValue would then throw a
        ' NullReferenceException.
        GetType(Csv2Json.JSONClass).GetField("DtJSONControl", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(json, control)
        Return json
    End Function

    ''' <summary>
    ''' The column count comes from the first row, named col0, col1 and so on. A later row with more
    ''' cells makes Rows.Add throw.
    ''' </summary>
    Private Shared Function Table(ParamArray rows As String()()) As DataTable
        Dim dt As New DataTable
        For i As Integer = 0 To rows(0).Length - 1
            dt.Columns.Add("col" & i)
        Next
        For Each r As String() In rows
            dt.Rows.Add(r)
        Next
        Return dt
    End Function

    ''' <summary>Runs the GSTR-1 conversion of the December 2026 section CSVs in dir; returns the
    ''' JSON, or Nothing, and the messages in output.</summary>
    Private Shared Function Gstr1(dir As String, ByRef output As String, Optional locale As String = Nothing) As String
        ' The quoted second argument keeps "period|folder|GSTIN" as one argument. Period 202612
        ' leads to the file name Gstr1_122026.json, with the month first.
        output = RunExe("Csv2Json.exe", "0 ""202612|" & dir & "|27AAAPA1234A1Z5""", dir, locale:=locale)
        Dim json As String = Path.Combine(dir, "Gstr1_122026.json")
        ' A missing file means the run stopped before writing JSON; tests assert Nothing for that
        ' case.
        Return If(File.Exists(json), File.ReadAllText(json), Nothing)
    End Function

    <Fact>
    Public Sub Gstr1JobWritesTheSectionsOfTheSampleCsvs()
        Dim output As String = Nothing
        Dim json As String = Gstr1(SampleDir(), output)
        ' The filing period 202612 is written as fp "122026", month then year.
        Assert.StartsWith("{""gstin"":""27AAAPA1234A1Z5"",""fp"":""122026""", json)
        Assert.Contains("""b2b"":[{""ctin"":""27BBBPB2345B1Z6"",""inv"":[{""inum"":""INV-001"",""idt"":""05-12-2026"",""val"":1770,""pos"":""27""", json)
        ' Tax of 12% on 500 is 60, split within the state as camt 30 and samt 30.
        Assert.Contains("{""num"":1201,""itm_det"":{""rt"":12,""txval"":500,""iamt"":0,""camt"":30,""samt"":30,""csamt"":0}}]},{""inum"":""INV-002""", json)
        Assert.Contains("{""ctin"":""29CCCPC3456C1Z7"",""inv"":[{""inum"":""INV-003""", json)
        ' Tax of 18% on 2000 is 360, which within the state becomes 180 central and 180 state.
        Assert.Contains("""b2cs"":[{""sply_ty"":""INTRA"",""typ"":""OE"",""pos"":""27"",""rt"":18,""txval"":2000,""iamt"":0,""camt"":180,""samt"":180", json)
        Assert.Contains("""nil"":{""inv"":[{""nil_amt"":300,""expt_amt"":150,""ngsup_amt"":0,""sply_ty"":""INTRAB2C""}]}", json)
        Assert.Contains("{""num"":2,""hsn_sc"":""8471"",""desc"":""Laptops"",""uqc"":""NOS"",""qty"":1,""val"":1770,""txval"":1500,""iamt"":75", json)
        Assert.Contains("""from"":""INV-001"",""to"":""INV-003"",""totnum"":3", json)
        Assert.Contains("""b2csa"":[{""omon"":""112026"",""sply_ty"":""INTRA"",""pos"":""27"",""typ"":""OE"",""itms"":[{""rt"":18,""txval"":3000,""camt"":270,""samt"":270,""csamt"":0}]}]", json)
        Assert.Contains("""ata"":[{""omon"":""102026"",""pos"":""29"",""sply_ty"":""INTER"",""itms"":[{""rt"":18,""ad_amt"":4000,""iamt"":720,""csamt"":0}]}]", json)
        Assert.Contains("""txpda"":[{""omon"":""092026"",""pos"":""24"",""sply_ty"":""INTER"",""itms"":[{""rt"":12,""ad_amt"":1000,""iamt"":120,""csamt"":0}]}]", json)
        Assert.Contains("""sbdt"":""19-12-2026"",""itms"":[{""txval"":20000,""rt"":5,""iamt"":1000,""csamt"":0}]}]}]", json)
        Assert.Contains("""expa"":[{""exp_typ"":""WOPAY"",""inv"":[{""oinum"":""E-201"",""oidt"":""10-11-2026"",""inum"":""E-201R""", json)
    End Sub

    <Fact>
    Public Sub AmountsKeepTheirDecimalPointUnderACommaCulture()
        Dim dir As String = SampleDir()
        ' The appended row carries a 65 differential percentage. 18% of 1000 is 180, times 0.65 is
        ' 117, split into 58.5 each. Under de_DE the decimals must still be written with points.
        File.AppendAllText(Path.Combine(dir, "AT_12.csv"), "27-Maharashtra,65,18,1000,0" & vbLf)
        Dim output As String = Nothing
        Dim json As String = Gstr1(dir, output, "de_DE.UTF-8")
        Assert.Contains("""at"":[{""pos"":""27"",""sply_ty"":""INTRA"",""diff_percent"":0.65,""itms"":[{""rt"":18,""ad_amt"":1000,""iamt"":0,""camt"":58.5,""samt"":58.5,""csamt"":0}]}]", json)
    End Sub

    <Fact>
    Public Sub ABlankRateTextCountsAsZeroTax()
        Dim dir As String = SampleDir()
        Dim exp As String = Path.Combine(dir, "EXP_12.csv")
        ' The cell that held the rate 5 becomes a quoted empty string, and the expected rt and
        ' iamt are then 0.
        File.WriteAllText(exp, File.ReadAllText(exp).Replace(",,5,20000,", ",,"""",20000,")) ' a quoted empty Rate cell
        Dim output As String = Nothing
        Assert.Contains("""sbdt"":""19-12-2026"",""itms"":[{""txval"":20000,""rt"":0,""iamt"":0,""csamt"":0}]}]}]", Gstr1(dir, output))
    End Sub

    <Fact>
    Public Sub JanuaryToMarchLieInTheSecondYearOfTheFinancialYear()
        Dim dir As String = SampleDir()
        ' Each file's original month name is swapped for one from January to March. For period
        ' 202612 these months fall in calendar 2027, as the expected omon values show.
        For Each edit As String() In {({"B2CSA_12.csv", "November", "January"}), ({"ATA_12.csv", "October", "February"}), ({"AADJA_12.csv", "September", "March"})}
            File.WriteAllText(Path.Combine(dir, edit(0)), File.ReadAllText(Path.Combine(dir, edit(0))).Replace(edit(1), edit(2)))
        Next
        Dim output As String = Nothing
        Dim json As String = Gstr1(dir, output)
        Assert.Contains("""b2csa"":[{""omon"":""012027""", json)
        Assert.Contains("""ata"":[{""omon"":""022027""", json)
        Assert.Contains("""txpda"":[{""omon"":""032027""", json)
    End Sub

    <Fact>
    Public Sub UnmappedNoteSupplyTypeIsReportedAndTheRunGoesOn()
        Dim dir As String = SampleDir()
        ' The appended note row has "Regular B2B" in the position the message calls
        ' NoteSupplyType. The run reports it but still writes JSON holding that row.
        File.AppendAllText(Path.Combine(dir, "CDNR_12.csv"), "24EEEPE5678E1Z9,Surat Textiles,CN-01,2026-12-22,C,24-Gujarat,N,Regular B2B,1180,,18,1000,0" & vbLf)
        Dim output As String = Nothing
        Dim json As String = Gstr1(dir, output)
        Assert.Contains("Incomplete/Invalid values in Csv CDNR file for Invoice Type : Regular B2B and ColumnName : NoteSupplyType in Row No. 1", output)
        Assert.Contains("""inv_typ"":""Regular B2B""", json)
    End Sub

    <Fact>
    Public Sub BlankInvoiceNumberStopsTheRunWithoutJson()
        Dim dir As String = SampleDir()
        Dim b2b As String = Path.Combine(dir, "B2B_12.csv")
        ' Blanking INV-002 empties one invoice number cell. The run must stop, write no JSON and
        ' name Row No. 3.
        File.WriteAllText(b2b, File.ReadAllText(b2b).Replace("INV-002", ""))
        Dim output As String = Nothing
        Assert.Null(Gstr1(dir, output))
        Assert.Contains("In Csv B2B file, InvoiceNumber cannot be empty in Row No. 3 Please check file again.", output)
    End Sub

    <Fact>
    Public Sub TaxIsSplitIntoCentralAndStateWithinTheStateAndIntegratedAcrossStates()
        ' Supplier GSTIN 27... makes state 27 intra-state. At 18% on 1000, state 27 gives camt and
        ' samt of 90 each and state 29 gives iamt 180. The row with 65 gives 180 × 0.65 = 117,
        ' split as 58.5 each.
        Dim b2cs As String = Converter().B2csJSONGenerator(Table(
            {"OE", "27-Maharashtra", "", "18", "1000", "0", Nothing},
            {"OE", "29-Karnataka", "", "18", "1000", "0", Nothing},
            {"OE", "27-Maharashtra", "65", "18", "1000", "0", Nothing}), "27AAAPA1234A1Z5")
        Assert.Contains("{""sply_ty"":""INTRA"",""typ"":""OE"",""pos"":""27"",""rt"":18,""txval"":1000,""iamt"":0,""camt"":90,""samt"":90", b2cs)
        Assert.Contains("{""sply_ty"":""INTER"",""typ"":""OE"",""pos"":""29"",""rt"":18,""txval"":1000,""iamt"":180,""camt"":0,""samt"":0", b2cs)
        Assert.Contains("""diff_percent"":0.65,""rt"":18,""txval"":1000,""iamt"":0,""camt"":58.5,""samt"":58.5", b2cs)
    End Sub

    <Fact>
    Public Sub ExportTaxIsScaledAt65PercentAndNilWithoutPayment()
        ' WPAY with 65: 5% of 10000 is 500, times 0.65 gives iamt 325. WOPAY leaves the IGST at 0
        ' although the rate is 5.
        Dim exp As String = Converter().ExpJSONGenerator(Table(
            {"WPAY", "E-302", "2026-12-20", "10500", "INBOM4", "7654322", "2026-12-21", "65", "5", "10000", "0"},
            {"WOPAY", "E-303", "2026-12-20", "10000", "INBOM4", "7654323", "2026-12-21", "", "5", "10000", "0"}))
        Assert.Contains("""sbdt"":""21-12-2026"",""diff_percent"":0.65,""itms"":[{""txval"":10000,""rt"":5,""iamt"":325,", exp)
        Assert.Contains("""inum"":""E-303""", exp)
        Assert.Contains("{""txval"":10000,""rt"":5,""iamt"":0,", exp)
    End Sub

    <Fact>
    Public Sub InvoicesAreGroupedUnderTheirRecipientGstin()
        ' INV-3 comes after INV-2 in the input but belongs to the first recipient. The checks
        ' require one block per GSTIN, in first-seen order, with INV-3 inside the first block.
        Dim b2b As String = Converter().B2BJSONGenerator(Table(
            {"27BBBPB2345B1Z6", "A", "INV-1", "2026-12-01", "100", "27-Maharashtra", "N", "", "Regular", "", "18", "100", "0"},
            {"29CCCPC3456C1Z7", "B", "INV-2", "2026-12-02", "100", "29-Karnataka", "N", "", "Regular", "", "18", "100", "0"},
            {"27BBBPB2345B1Z6", "A", "INV-3", "2026-12-03", "100", "27-Maharashtra", "N", "", "Regular", "", "18", "100", "0"}), "27AAAPA1234A1Z5")
        Dim first As Integer = b2b.IndexOf("""ctin"":""27BBBPB2345B1Z6""")
        Dim second As Integer = b2b.IndexOf("""ctin"":""29CCCPC3456C1Z7""")
        Assert.True(first >= 0 AndAlso second > first)
        Assert.Equal(first, b2b.LastIndexOf("""ctin"":""27BBBPB2345B1Z6"""))
        Assert.InRange(b2b.IndexOf("""inum"":""INV-3"""), first, second)
        Assert.True(b2b.IndexOf("""inum"":""INV-2""") > second)
    End Sub

    <Fact>
    Public Sub SummaryBlockTakesFourRowsAndAPlainHeaderOne()
        Dim json As New Csv2Json.JSONClass
        ' A table starting with a "Summary For" row loses its first four rows. A plain header
        ' table loses only its first row; in both cases one data row remains.
        Dim summary As DataTable = json.RemoveSummaryHeadings(Table({"Summary For B2B(4)", ""}, {"No. of Recipients", ""}, {"2", ""}, {"GSTIN/UIN of Recipient", ""}, {"27BBBPB2345B1Z6", ""}))
        Assert.Equal("27BBBPB2345B1Z6", summary.Rows.Cast(Of DataRow).Single().Item(0))
        Dim plain As DataTable = json.RemoveSummaryHeadings(Table({"Type", ""}, {"OE", ""}))
        Assert.Equal("OE", plain.Rows.Cast(Of DataRow).Single().Item(0))
    End Sub

    ''' <summary>Runs the e-way conversion of the sample bills, changed by edit if given, for a user;
    ''' returns the JSON, or Nothing, and the messages in output.</summary>
    Private Shared Function EWay(gstin As String, role As String, ByRef output As String, Optional edit As Func(Of String, String) = Nothing) As String
        Dim dir As String = SampleDir()
        If edit IsNot Nothing Then File.WriteAllText(Path.Combine(dir, "eway.csv"), edit(File.ReadAllText(Path.Combine(dir, "eway.csv"))))
        ' Argument "1" picks the e-way job. The quoted pipe string carries a first field "x", the
        ' CSV path, the user GSTIN, the role, then the user's name, address, city, state and
        ' pincode.
        output = RunExe("Csv2Json.exe", "1 ""x|" & Path.Combine(dir, "eway.csv") & "|" & gstin & "|" & role & "|Apex Traders|12 Market Road|Pune|Maharashtra|411001""", dir)
        Dim json As String = Path.Combine(dir, "eway.JSON")
        Return If(File.Exists(json), File.ReadAllText(json), Nothing)
    End Function

    <Fact>
    Public Sub EWayJobWritesEachBillWithItsItemsAndTotals()
        Dim output As String = Nothing
        Dim json As String = EWay("27AAAPA1234A1Z5", "taxpayer", output)
        Assert.StartsWith("{""version"":""1.0.0219"",""billLists"":[{""userGstin"":""27AAAPA1234A1Z5"",""supplyType"":""O"",""subSupplyType"":1,""docType"":""INV"",""docNo"":""EW-001"",""docDate"":""05/12/2026"",""fromGstin"":""27AAAPA1234A1Z5""", json)
        Assert.Contains("""toGstin"":""29CCCPC3456C1Z7"",""toTrdName"":""Bangalore Stores"",""toAddr1"":""4 MG Road"",""toAddr2"":"""",""toPlace"":""Bengaluru"",""toPincode"":560001,""toStateCode"":29,""actToStateCode"":29", json)
        ' 18% of the 55000 taxable value is the 9900 IGST, and 55000 + 9900 = 64900 is the invoice
        ' total.
        Assert.Contains("""totalValue"":55000,""cgstValue"":0,""sgstValue"":0,""igstValue"":9900,""cessValue"":0,""cessNonAdvolValue"":0,""OthValue"":0,""totInvValue"":64900,""transMode"":1,""transDistance"":840", json)
        Assert.Contains("""mainHsnCode"":84716060,""itemList"":[{""itemNo"":1,""productName"":""Laptop"",""productDesc"":""Laptop computer"",""hsnCode"":8471,""quantity"":2,""qtyUnit"":""NOS"",""taxableAmount"":50000,""sgstRate"":0,""cgstRate"":0,""igstRate"":18", json)
        Assert.Contains("{""itemNo"":2,""productName"":""Mouse""", json)
        Assert.Contains("""docNo"":""EW-002"",""docDate"":""09/12/2026""", json)
        ' The second bill stays within state 27: 2.5% central and 2.5% state on 2000 give 50 each.
        Assert.Contains("""totalValue"":2000,""cgstValue"":50,""sgstValue"":50,""igstValue"":0", json)
        Assert.EndsWith("""itemList"":[{""itemNo"":1,""productName"":""T-shirt"",""productDesc"":""Cotton T-shirt"",""hsnCode"":6109,""quantity"":40,""qtyUnit"":""PCS"",""taxableAmount"":2000,""sgstRate"":2.5,""cgstRate"":2.5,""igstRate"":0,""cessRate"":0,""cessNonAdvol"":0}]}]}", json)
    End Sub

    <Fact>
    Public Sub TheFlagDecidesWhetherTheUserMustBeTheSenderOrTheTransporter()
        Dim output As String = Nothing
        ' As taxpayer the user GSTIN must equal the sender's GSTIN, so a different GSTIN stops the
        ' run without JSON. The same GSTIN is accepted in the transporter role and written as
        ' transporterId.
        Assert.Null(EWay("27DDDPD4567D1Z8", "taxpayer", output))
        Assert.Contains("Taxpayer's  GSTIN must be same as From_GSTIN in case of 'OutWard' SupplyType in row no. 1", output)
        Assert.Contains("""transporterId"":""27DDDPD4567D1Z8""", EWay("27DDDPD4567D1Z8", "transporter", output))
        ' In the transporter role the sender's own GSTIN does not match the row's transporter ID,
        ' so the run stops.
        Assert.Null(EWay("27AAAPA1234A1Z5", "transporter", output))
        Assert.Contains("Your Trans ID should match with the GSTIN/Transporter ID in Row No. 1", output)
    End Sub

    <Fact>
    Public Sub StateNamesMapToTheirCodesAndCodesPassThrough()
        Dim json As New Csv2Json.JSONClass
        Assert.Equal("29", json.GetStateCode("Karnataka"))
        Assert.Equal("26", json.GetStateCode("Dadar and Nagar Haveli"))
        Assert.Equal("99", json.GetStateCode("OTHER COUNTRIES"))
        Assert.Equal("36", json.GetStateCode("Telangana"))
        ' A value that is already a code comes back unchanged, and an unknown name gives Nothing.
        Assert.Equal("07", json.GetStateCode("07"))
        Assert.Null(json.GetStateCode("Atlantis"))
    End Sub

    <Fact>
    Public Sub InvoiceTotalsAreCheckedAgainstTheirLines()
        Dim output As String = Nothing
        ' Only the third row's total is changed to 2110, so only row 3 may be reported.
        EWay("27AAAPA1234A1Z5", "taxpayer", output, Function(csv) csv.Replace(",2100,", ",2110,"))
        Assert.Contains("In eWAY csv file, 'Total Invoice Value' has Invalid Data in row no. 3", output)
        Assert.DoesNotContain("'Total Invoice Value' has Invalid Data in row no. 1", output)
        ' The mouse line made tax-free, its IGST cell left empty: the first bill's total is 64000.
        Dim json As String = EWay("27AAAPA1234A1Z5", "taxpayer", output, Function(csv) csv.Replace(",64900,", ",64000,").Replace("5000,0+0+18+0+0,0,0,900,", "5000,0+0+0+0+0,0,0,,"))
        ' Without the mouse's 900, IGST is 18% of the laptop's 50000, that is 9000; 55000 + 9000
        ' gives the 64000 total.
        Assert.Contains("""igstValue"":9000,""cessValue"":0,""cessNonAdvolValue"":0,""OthValue"":0,""totInvValue"":64000,", json)
    End Sub
End Class
