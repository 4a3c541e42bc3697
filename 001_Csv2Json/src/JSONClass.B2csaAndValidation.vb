' Builds the "b2csa" JSON array from amended small consumer sales rows, driven by a control table
' that maps CSV column names to JSON field names, a value method and a data type.
' B2csaJSONGenerator groups the rows by OriginalMonth and then by PlaceOfSupply, and checks each
' place of supply. It hands each group to ProcessDtCSVJSONB2csa, which walks the control rows and
' asks getJsonValuePairb2csa for one "name":value, pair per column. The JSON text builds up in the
' shared field strfinalB2csa across recursive calls, so the string returned for the last group
' holds every group. Bad input shows a message box and then stops the whole application with End;
' validateGSTIN and validateUQC are standalone checks.
Imports System.Text.RegularExpressions

Partial Public Class JSONClass

    ''' <summary>
    ''' Returns one "jsonfield":value, pair with its trailing comma for the control row whose
    ''' csvcolname matches. It returns an empty string when no control row matches or no branch sets
    ''' a value. Method A copies the CSV cell, while method C derives the value from several cells
    ''' and the supplier GSTIN.
    ''' </summary>
    Public Function getJsonValuePairb2csa(Csvcolname As String, DtjsonStruc As DataTable, DtCSV As DataRow, GSTIN As String) As String

        Dim dr1() As DataRow
        dr1 = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim strjsonValuePair As String = ""
        If dr1.Count > 0 Then
            Select Case dr1(0)("method")
                Case "A"

                    ' An empty cell for a String field is fatal: the message names the row's
                    ' seqno, and End then stops the entire program, not just this export.
                    Dim value = ConvertToString(DtCSV(Csvcolname)).Trim
                    If (value = "" And dr1(0)("datatype1").ToString.Trim = "String") Then
                        If IsDBNull(DtCSV("PlaceOfSupply")) Then
                            MsgBox("In Csv B2CSA file, Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                            End
                        Else
                            MsgBox("Incomplete/Invalid values in Csv B2CSA file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                            End
                        End If

                    End If
                    Select Case Csvcolname

                        Case "PlaceOfSupply"
                            ' Place of supply is written as the StartLetter result of length 2,
                            ' the same form that the GstPos branch compares against the GSTIN.
                            value = StartLetter(value, 2, "B2CSA")

                    End Select
                    ' A datatype other than string or int leaves the pair empty, so the field is
                    ' left out of the JSON. For int, an empty cell becomes 0.
                    Select Case LCase(dr1(0)("datatype1").ToString.Trim)
                        Case "string"

                            strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(value) & ","
                        Case "int"
                            If (Not String.IsNullOrEmpty(value)) Then
                                strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & value & ","
                            Else
                                strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & 0 & ","
                            End If
                    End Select
                Case "C"

                    ' Only "65", "0" or blank are accepted. "65" emits 0.65, "0" or blank emits
                    ' nothing, and any other value ends the program. A null cell also emits
                    ' nothing here.
                    If Csvcolname = "ApplicablePercentofTaxRate" Then

                        If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                            If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                    Dim ApplicablePercentofTaxRate As Decimal
                                    ApplicablePercentofTaxRate = New Decimal
                                    ApplicablePercentofTaxRate = 65 / 100
                                    strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & ApplicablePercentofTaxRate & ","
                                End If
                            Else
                                If IsDBNull(DtCSV("PlaceOfSupply")) Then
                                    MsgBox("In Csv B2CSA file, Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else

                                    MsgBox("Incomplete/Invalid values in Csv B2CSA file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If
                            End If
                        End If

                    End If
                    ' After the ApplicablePercentofTaxRate block, control still falls into the tax
                    ' Else branch below. The 0.65 pair survives because that branch's Select Case
                    ' only writes for camt, samt or iamt.
                    Dim POS As String = ConvertToString(DtCSV("PlaceOfSupply"))
                    If Csvcolname = "GstPos" Then
                        Dim GSTINSateCode As String = StartLetter(POS, 2, "B2CSA")
                        Dim SupplierSatecode As String = StartLetter(GSTIN, 2, "B2CSA")
                        Dim GstPos As String = ""
                        ' The supply is INTRA when the place of supply and the GSTIN give the same
                        ' two-character StartLetter result, and INTER otherwise.
                        If GSTINSateCode = SupplierSatecode Then
                            GstPos = "INTRA"
                        Else
                            GstPos = "INTER"
                        End If
                        strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(GstPos) & ","
                    ElseIf Csvcolname = "MonthYear" Then

                        Dim OriginalMonth As String = ConvertToString(DtCSV("OriginalMonth"))
                        ' The month name is placed between day 1 and year 1990 so that Date.Parse
                        ' can read it as a date and return its month number. A single-digit month
                        ' is then padded, so month 3 becomes "03".
                        Dim Month As String = Date.Parse("1" & OriginalMonth & "1990").Month.ToString
                        If Month.Length = 1 Then
                            Month = "0" & Month & ""
                        End If
                        Dim FinancialYear As String = ConvertToString(DtCSV("FinancialYear"))
                        ' The four-character StartLetter result of FinancialYear follows the
                        ' month, giving month then year; January to March lie in the second year
                        ' of the financial year, so "2017-18" gives "042017" but "012018".
                        Dim Year As String = StartLetter(FinancialYear, 4, "B2CSA")
                        If CInt(Month) < 4 Then Year = CStr(CInt(Year) + 1)
                        Dim MonthYear As String = Month & Year & ""
                        strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(MonthYear) & ","
                    Else

                        Dim GSTINSateCode As String = StartLetter(POS, 2, "B2CSA")
                        Dim SupplierSatecode As String = StartLetter(GSTIN, 2, "B2CSA")

                        ' A null Rate or TaxableValue counts as 0, so the tax comes out as 0
                        ' rather than failing.
                        Dim Rate As Decimal
                        Rate = New Decimal
                        If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                            Rate = DtCSV("Rate")
                        Else
                            Rate = 0
                        End If
                        Dim TaxableValue As Decimal
                        TaxableValue = New Decimal
                        If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                            TaxableValue = DtCSV("TaxableValue")
                        Else
                            TaxableValue = 0
                        End If
                        ' For an intra-state supply, central and state tax are each half the rate.
                        ' For example, Rate 18 on TaxableValue 1000 gives 18*1000/200 = 90, or
                        ' 90*0.65 = 58.5 when the applicable percent is set.
                        If GSTINSateCode = SupplierSatecode Then
                            Dim camt As Decimal
                            camt = New Decimal
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                camt = (Rate * TaxableValue) / 200
                                camt = Math.Round(camt, 2)
                            Else
                                ' Any value other than null, "0" or blank scales the tax by the
                                ' fixed 0.65, not by the number in the cell.
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    camt = (Rate * TaxableValue) / 200
                                    camt = Math.Round(camt, 2)
                                Else
                                    camt = (Rate * TaxableValue) / 200
                                    camt = Math.Round(camt * 0.65, 2)
                                End If
                            End If

                            ' camt and samt get the same amount. Any other field name, such as
                            ' iamt, leaves the pair unchanged, so intra rows emit no integrated
                            ' tax.
                            Select Case dr1(0)("jsonfieldname")
                                Case "camt"
                                    strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & camt & ","
                                Case "samt"
                                    strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & camt & ","
                            End Select
                        Else
                            ' For an inter-state supply, the full rate becomes integrated tax. For
                            ' example, Rate 18 on 1000 gives 180, or 117 at 65 percent; the camt
                            ' and samt fields emit nothing here.
                            Dim iamt As Decimal
                            iamt = New Decimal
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                iamt = (Rate * TaxableValue) / 100
                                iamt = Math.Round(iamt, 2)
                            Else
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    iamt = (Rate * TaxableValue) / 100
                                    iamt = Math.Round(iamt, 2)
                                Else
                                    iamt = (Rate * TaxableValue) / 100
                                    iamt = Math.Round(iamt * 0.65, 2)
                                End If
                            End If
                            Select Case dr1(0)("jsonfieldname")
                                Case "iamt"
                                    strjsonValuePair = AddDoubleQuotesTostr(dr1(0)("jsonfieldname")) & ":" & iamt & ","

                            End Select
                        End If
                    End If

            End Select

        End If
        Return strjsonValuePair
    End Function

    ''' <summary>
    ''' Returns "b2csa":[...] with one object per month and place of supply, or an empty string when
    ''' the table has no rows. CopyToDataTable throws if the control table has no b2csa rows.
    ''' </summary>
    Public Function B2csaJSONGenerator(dtata As DataTable, GSTIN As String) As String
        Dim DtJSONControlB2csa As DataTable
        DtJSONControlB2csa = DtJSONControl.Select("CSVfilename='b2csa'").CopyToDataTable
        dtata = SetColHeadings(dtata, DtJSONControlB2csa)
        dtata = AddSequenceNoColomnDt(dtata)

        Dim strFinalB2csaArray As String = ""
        If dtata.Rows.Count > 0 Then
            strFinalB2csaArray = AddDoubleQuotesTostr("b2csa") & ":["

            Dim lstunique1 As List(Of String)
            ' The outer grouping is by OriginalMonth and the inner one by PlaceOfSupply within
            ' that month's rows. A place that appears in two months therefore gives two objects.
            lstunique1 = GetUniquevaluelist(dtata, "OriginalMonth", "B2CSA")
            Dim firstsortvalue = ""
            For d As Integer = 0 To lstunique1.Count - 1
                Dim dtB2Bcsv() As DataRow
                dtB2Bcsv = dtata.Select("OriginalMonth='" & lstunique1(d) & "'")

                Dim lstunique2 As List(Of String)
                lstunique2 = getUniquevalueforvaluelist(lstunique1(d), dtB2Bcsv, "OriginalMonth", "PlaceOfSupply", "B2CSA")

                For d1 As Integer = 0 To lstunique2.Count - 1
                    ' An invalid place of supply ends the program before any JSON for that group
                    ' is written.
                    If Not validatePOS(lstunique2(d1)) Then
                        MsgBox("In Csv B2CSA file, Place Of Supply :" & Chr(34) & lstunique2(d1) & Chr(34) & " is invalid.Please check file again.")
                        End
                    End If

                    Dim DtCSVNew As New DataTable
                    DtCSVNew = dtB2Bcsv.CopyToDataTable
                    Dim dr() As DataRow
                    dr = DtCSVNew.Select("PlaceOfSupply ='" & lstunique2(d1) & "'")
                    ' firstsortvalue is reused to receive the whole accumulated buffer. After the
                    ' loops it holds all groups, each ending with "},".
                    firstsortvalue = ProcessDtCSVJSONB2csa(lstunique2(d1), DtJSONControlB2csa, dr, 0, 0, "PlaceOfSupply", GSTIN)
                Next
            Next
            ' Drops the last group's trailing comma before closing the array.
            If firstsortvalue.Length > 0 Then
                firstsortvalue = firstsortvalue.Remove(firstsortvalue.Length - 1)
            End If
            strFinalB2csaArray = strFinalB2csaArray & firstsortvalue & "]"


        End If
        Return strFinalB2csaArray


    End Function
    ''' <summary>
    ''' Writes JSON for one group into strfinalB2csa by walking control rows from startIndex. Fields
    ''' before a levelfield row come from dtB2Bcsv(dtB2Bcsv1) and form the group object. The
    ''' levelfield row opens a named array, and each matching row becomes an item filled by a
    ''' recursive call that starts at the row after levelfield. firstsortvalue names the column that
    ''' is filtered against ctin.
    ''' </summary>
    Public Function ProcessDtCSVJSONB2csa(ctin As String, dtjsoncsv As DataTable, dtB2Bcsv() As DataRow, startIndex As Integer, dtB2Bcsv1 As Integer, firstsortvalue As String, GSTIN As String) As String
        ' -1 means no levelfield row has been seen yet. In recursive calls it stays -1, so every
        ' remaining control row is written as a plain pair.
        Dim LevelIndex As Integer = -1
        For row As Integer = startIndex To dtjsoncsv.Rows.Count - 1
            If LCase(dtjsoncsv.Rows(row)("csvcolname")) <> "levelfield" Then
                Dim CSVcolName As String = dtjsoncsv.Rows(row)("CSVcolName")
                Dim strjsonvaluepair As String = ""

                Dim DT1 As New DataTable
                DT1 = dtB2Bcsv.CopyToDataTable

                ' All rows passed in already share this place of supply, so the filter keeps each
                ' of them as one array item.
                If row = LevelIndex Then
                    Dim dr() As DataRow = DT1.Select(firstsortvalue & "='" & ctin & "'")


                    For i As Integer = 0 To dr.Length - 1
                        strfinalB2csa = strfinalB2csa & "{"
                        ' The recursive call writes straight into strfinalB2csa, so its return
                        ' value is not used.
                        ProcessDtCSVJSONB2csa(ctin, dtjsoncsv, dr, row, i, firstsortvalue, GSTIN)

                        strfinalB2csa = strfinalB2csa & "},"
                    Next
                    ' Removes the last item's comma, closes the array and the group object, and
                    ' then moves row to the end. This stops later control rows, already written
                    ' inside each item, from being written again at group level.
                    strfinalB2csa = strfinalB2csa.Remove(strfinalB2csa.Length - 1)
                    strfinalB2csa = strfinalB2csa & "]},"

                    row = dtjsoncsv.Rows.Count - 1
                ElseIf row = dtjsoncsv.Rows.Count - 1 Then

                    strjsonvaluepair = getJsonValuePairb2csa(CSVcolName, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                    ' The last control row drops its comma, so the caller's closing "}" follows a
                    ' value directly.
                    strjsonvaluepair = strjsonvaluepair.Remove(strjsonvaluepair.Length - 1)

                ElseIf row = 0 Then
                    ' Only a call starting at control row 0, which is the top-level call, opens
                    ' the group object with "{".
                    strjsonvaluepair = "{" & getJsonValuePairb2csa(CSVcolName, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)

                Else

                    strjsonvaluepair = getJsonValuePairb2csa(CSVcolName, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)


                End If


                strfinalB2csa = strfinalB2csa & strjsonvaluepair
            Else
                ' For a levelfield row, writes "jsonfieldname":[ and marks the next control row as
                ' where the items start.
                Dim jfname1 As String = ""
                jfname1 = dtjsoncsv.Rows(row)("jsonfieldname")
                jfname1 = AddDoubleQuotesTostr(jfname1) & ":" & "["
                LevelIndex = row + 1
                strfinalB2csa = strfinalB2csa & jfname1
            End If

        Next


        Return strfinalB2csa

    End Function

    ''' <summary>
    ''' True only for a 15-character string matching 2 digits, 4 letters, 1 letter or digit, 4
    ''' digits, 1 letter and 3 letters or digits. The pattern consumes exactly 15 characters, so
    ''' although it is not anchored, a match spans the whole string.
    ''' </summary>
    Function validateGSTIN(GSTIN As String) As Boolean
        If GSTIN <> "" Then
            If GSTIN.Length = 15 Then

                Dim str12 As String = "[0-9]{2}[a-zA-Z]{4}[a-zA-Z0-9]{1}\d{4}[a-zA-Z]{1}[a-zA-Z0-9]{3}"
                Dim m2 As Regex
                m2 = New Regex(str12)
                If m2.Match(GSTIN).Success = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Unit codes are held as "code-NAME" entries. The input is upper-cased and looked up with
    ''' FindIndexListOfString, where -1 means not found, and empty input returns False.
    ''' </summary>
    Function validateUQC(UQC As String) As Boolean
        If UQC <> "" Then
            Dim ScripTextArray() As String = {"BAG-BAGS", "BAL-BALE", "BDL-BUNDLES", "BKL-BUCKLES", "BOU-BILLION OF UNITS", "BOX-BOX", "BTL-BOTTLES", "BUN-BUNCHES", "CAN-CANS", "CBM-CUBIC METERS", "CCM-CUBIC CENTIMETERS", "CMS-CENTIMETERS", "CTN-CARTONS", "DOZ-DOZENS", "DRM-DRUMS", "GGR-GREAT GROSS", "GMS-GRAMMES", "GRS-GROSS", "GYD-GROSS YARDS", "KGS-KILOGRAMS", "KLR-KILOLITRE", "KME-KILOMETRE", "MLT-MILILITRE", "MTR-METERS", "MTS-METRIC TON", "NOS-NUMBERS", "PAC-PACKS", "PCS-PIECES", "PRS-PAIRS", "QTL-QUINTAL", "ROL-ROLLS", "SET-SETS", "SQF-SQUARE FEET", "SQM-SQUARE METERS", "SQY-SQUARE YARDS", "TBS-TABLETS", "TGM-TEN GROSS", "THD-THOUSANDS", "TON-TONNES", "TUB-TUBES", "UGS-US GALLONS", "UNT-UNITS", "YDS-YARDS", "OTH-OTHERS"}
            Dim Listarray1 As List(Of String)
            Listarray1 = New List(Of String)(ScripTextArray)
            Dim Idx As Integer = FindIndexListOfString(Listarray1, UCase(UQC), False)
            If Idx = -1 Then
                Return False
            Else
                Return True
            End If

        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same lookup against "NN-State name" entries, but without upper-casing the input
    ''' first. Empty input returns False, and B2csaJSONGenerator calls this once for each distinct
    ''' place of supply.
    ''' </summary>
    Function validatePOS(POS As String) As Boolean
        If POS <> "" Then
            Dim ScripTextArray() As String = {"01-Jammu and Kashmir", "02-Himachal Pradesh", "03-Punjab", "04-Chandigarh", "05-Uttarakhand", "06-Haryana", "07-Delhi", "08-Rajasthan", "09-Uttar Pradesh", "10-Bihar", "11-Sikkim", "12-Arunachal Pradesh", "13-Nagaland", "14-Manipur", "15-Mizoram", "16-Tripura", "17-Meghalaya", "18-Assam", "19-West Bengal", "20-Jharkhand", "21-Odisha", "22-Chhattisgarh", "23-Madhya Pradesh", "24-Gujarat", "25-Daman and Diu", "26-Dadra and Nagar Haveli", "27-Maharashtra", "29-Karnataka", "30-Goa", "31-Lakshadweep", "32-Kerala", "33-Tamil Nadu", "34-Pondicherry", "35-Andaman and Nicobar Islands", "36-Telangana", "37-Andhra Pradesh", "97-Other Territory"}

            Dim Listarray1 As List(Of String)
            Listarray1 = New List(Of String)(ScripTextArray)
            Dim Idx As Integer = FindIndexListOfString(Listarray1, POS, False)
            If Idx = -1 Then
                Return False
            Else
                Return True
            End If

        Else
            Return False
        End If
    End Function
End Class
