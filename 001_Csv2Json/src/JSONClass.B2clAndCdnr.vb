' Builds the JSON text for three return sections from CSV rows: large consumer invoices, their
' amendments, and credit/debit notes to registered buyers. Each generator filters the shared
' layout table DtJSONControl to its section, renames the CSV columns and groups rows by place of
' supply or buyer tax ID. It validates each group key and then passes the group to a row
' processor. The B2CL and B2CLA generators share a recursive processor that appends to the
' class-level string strfinalB2cl. Any invalid value shows a message box and ends the program with
' End instead of returning an error.
Imports System.IO
Imports System.Linq

Partial Public Class JSONClass

    ''' <summary>
    ''' Returns "b2cl":[...] with one object per place of supply, or an empty string when the table
    ''' has no rows.
    ''' </summary>
    Public Function B2clJSONGenerator(ByVal dtB2cl As DataTable) As String
        ' CopyToDataTable throws when no layout rows exist for b2cl, so the layout table must
        ' contain this section.
        Dim dtjsonstructb2cl As DataTable = DtJSONControl.Select("CSVfilename='b2cl'").CopyToDataTable
        dtB2cl = SetColHeadings(dtB2cl, dtjsonstructb2cl)
        Dim Posl As New List(Of String)
        Dim strresultb2cl As String = ""
        If dtB2cl.Rows.Count > 0 Then
            dtB2cl = AddSequenceNoColomnDt(dtB2cl)

            strresultb2cl = AddDoubleQuotesTostr("b2cl") & ":["

            ' Each distinct place of supply becomes one object in the output array.
            Posl = GetUniquevaluelist(dtB2cl, "PlaceOfSupply", "B2CL")

            Dim strpos As String = ""


            For i = 0 To Posl.Count - 1
                'gstvalidation
                If validatePOS(Posl(i)) = False Then
                    MsgBox("In Csv B2CL file, Place Of Supply :" & Chr(34) & Posl(i) & Chr(34) & " is invalid.Please check file again.")
                    End
                End If


                Dim Rows() As DataRow = dtB2cl.Select("PlaceOfSupply ='" & Posl(i) & "'")
                ' Each call appends to strfinalB2cl and returns the whole accumulated text, so
                ' after the last pass strpos holds every group.
                strpos = ProcessDtCSVJSONB2cl(Posl(i), dtjsonstructb2cl, Rows, 0, 0, "PlaceOfSupply", "InvoiceNumber", "B2CL")


            Next
            ' Drops the trailing comma left after the last group before the array is closed.
            If strpos.Length > 0 Then
                strpos = strpos.Remove(strpos.Length - 1)
            End If
            strresultb2cl += strpos & "]"

        End If

        Return strresultb2cl
    End Function

    ''' <summary>
    ''' Walks the layout rows from startIndex and writes one JSON fragment into strfinalB2cl. A
    ''' non-itm_det "levelfield" row opens an array, and the next row becomes a grouping point.
    ''' There the method recurses once per distinct invoice or once per item row, passing the
    ''' current layout index so the grouping field is written as the first key of each nested
    ''' object. Values are read from the row at index dtB2Bcsv1 of the passed rows.
    ''' </summary>
    Public Function ProcessDtCSVJSONB2cl(ByVal Pos As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv() As DataRow, ByVal startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal secondsortvalue As String, ByVal CsvFileName As String) As String
        ' Index of the layout row that follows an array-opening level row; it stays -1 in each new
        ' call, so a recursive call started at that index writes it as an ordinary field.
        Dim levelednoend As Integer = -1
        For j As Integer = startIndex To dtjsoncsv.Rows.Count - 1

            If LCase(dtjsoncsv.Rows(j)("csvcolname")) <> "levelfield" Then
                Dim strValePair As String = dtjsoncsv.Rows(j)("CSVcolName")
                Dim strpair As String = ""

                Dim dtB2Bcsv2 As New DataTable
                dtB2Bcsv2 = dtB2Bcsv.CopyToDataTable
                If j = levelednoend Then

                    Dim listbycolname As List(Of String) = getUniquevalueforvaluelist(Pos, dtB2Bcsv, firstsortvalue, secondsortvalue, CsvFileName)
                    ' Item level: every CSV row of the current invoice becomes its own object,
                    ' where Pos now carries the invoice number passed in by the caller.
                    If strValePair = "(Incremental field)" Then

                        Dim row3() As DataRow = dtB2Bcsv2.Select(secondsortvalue & "='" & Pos & "'")
                        For i = 0 To row3.Length - 1
                            strfinalB2cl += "{"
                            ' Restarting at j with row index i writes this item's fields from row
                            ' i of row3.
                            ProcessDtCSVJSONB2cl(Pos, dtjsoncsv, row3, j, i, firstsortvalue, secondsortvalue, CsvFileName)
                            ' The first brace closes the itm_det object and the second closes the
                            ' item object.
                            strfinalB2cl += "}},"
                        Next
                        strfinalB2cl = strfinalB2cl.Remove(strfinalB2cl.Length - 1)
                        ' Moving j to the last index makes Next leave the loop, because the
                        ' recursive calls have already written the remaining layout rows.
                        j = dtjsoncsv.Rows.Count - 1
                        Continue For

                    End If

                    ' Invoice level: one object per value in the list from
                    ' getUniquevalueforvaluelist, built from the rows whose grouping column equals
                    ' that value.
                    For i = 0 To listbycolname.Count - 1

                        strfinalB2cl += "{"
                        Dim row3() As DataRow = dtB2Bcsv2.Select(strValePair & "='" & listbycolname(i) & "'")
                        ' Because j is not 0 here, the recursive call adds no opening brace; the
                        ' brace written just above supplies it.
                        ProcessDtCSVJSONB2cl(listbycolname(i), dtjsoncsv, row3, j, 0, firstsortvalue, secondsortvalue, CsvFileName)
                        ' Closes the items array and the invoice object.
                        strfinalB2cl += "]},"
                    Next
                    strfinalB2cl = strfinalB2cl.Remove(strfinalB2cl.Length - 1)

                    ' Closes the invoice array and the place-of-supply object opened at j = 0.
                    strfinalB2cl += "]},"


                    j = dtjsoncsv.Rows.Count - 1
                Else

                    ' The last layout row loses its trailing comma so that the object can be
                    ' closed by the caller.
                    If j = dtjsoncsv.Rows.Count - 1 Then

                        strpair = getJsonValuePairB2cl(strValePair, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                        strpair = strpair.Remove(strpair.Length - 1)
                    ElseIf j = 0 Then
                        ' Only the top-level call starts at layout row 0, so only it opens the
                        ' outer object.
                        strpair = "{" & getJsonValuePairB2cl(strValePair, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)

                    Else

                        strpair = getJsonValuePairB2cl(strValePair, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)

                    End If

                    strfinalB2cl += strpair
                End If
            Else

                Dim strtemp As String = ""
                strtemp = dtjsoncsv.Rows(j)("jsonfieldname")
                ' itm_det opens a nested object rather than an array and sets no grouping point,
                ' so the following rows are written as plain fields.
                If strtemp = "itm_det" Then
                    strtemp = AddDoubleQuotesTostr(strtemp) & ":{"
                Else
                    strtemp = AddDoubleQuotesTostr(strtemp) & ":["
                    ' Marks the next layout row as the point where the output splits into groups.
                    levelednoend = (j + 1)
                End If
                strfinalB2cl += strtemp


            End If


        Next

        Return strfinalB2cl


    End Function


    ''' <summary>
    ''' Same shape as B2clJSONGenerator, but keyed by the original place of supply and original
    ''' invoice number.
    ''' </summary>
    Public Function B2claJSONGenerator(ByVal dtB2cla As DataTable) As String
        Dim dtjsonstructb2cl As DataTable = DtJSONControl.Select("CSVfilename='b2cla'").CopyToDataTable
        dtB2cla = SetColHeadings(dtB2cla, dtjsonstructb2cl)
        dtB2cla = AddSequenceNoColomnDt(dtB2cla)
        Dim Posl As New List(Of String)
        Dim strfinalb2cla As String = ""
        If dtB2cla.Rows.Count > 0 Then

            strfinalb2cla = AddDoubleQuotesTostr("b2cla") & ":["

            Posl = GetUniquevaluelist(dtB2cla, "OriginalPlaceOfSupply", "B2CLA")

            Dim strpos As String = ""
            ' Clears the shared accumulator so that text from an earlier section is not repeated
            ' in this one.
            strfinalB2cl = ""

            For i = 0 To Posl.Count - 1
                'gstvalidation
                If validatePOS(Posl(i)) = False Then
                    MsgBox("In Csv B2CLA file, Original Place Of Supply :" & Chr(34) & Posl(i) & Chr(34) & " is invalid.Please check file again.")
                    End
                End If

                Dim Rows() As DataRow = dtB2cla.Select("OriginalPlaceOfSupply ='" & Posl(i) & "'")
                strpos = ProcessDtCSVJSONB2cl(Posl(i), dtjsonstructb2cl, Rows, 0, 0, "OriginalPlaceOfSupply", "OriginalInvoiceNumber", "B2CLA")

            Next
            If strpos.Length > 0 Then
                strpos = strpos.Remove(strpos.Length - 1)
            End If
            strfinalb2cla += strpos & "]"

        End If

        Return strfinalb2cla
    End Function


    ''' <summary>
    ''' Returns one "name":value, fragment for a CDNR column. Method "A" copies the CSV value after
    ''' validation, and method "C" computes it from rate, taxable value, place of supply and the
    ''' supplier GSTIN. It returns an empty string when the column has no layout row or when no case
    ''' applies.
    ''' </summary>
    Public Function getJsonValuePairCdnr(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal gstin As String) As String
        Dim structarry() As DataRow = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim strjsonvaluepair As String = ""

        If structarry.Count > 0 Then
            Select Case structarry(0)("method")
                Case "A"
                    Dim strCsvvalue As String = ConvertToString(DtCSV(Csvcolname)).Trim
                    ' An empty value in a String column is fatal; the message names the note
                    ' number, or reports it missing when that cell is null.
                    If strCsvvalue = "" And structarry(0)("datatype1").ToString.Trim = "String" Then
                        If IsDBNull(DtCSV("NoteNumber")) Then
                            MsgBox("In Csv CDNR file, Note Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                            End
                        Else
                            MsgBox("Incomplete/Invalid values in Csv CDNR file for Note Number : " & DtCSV("NoteNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                            End
                        End If
                    End If



                    Select Case Csvcolname

                        Case "NoteDate"

                            ' DateConv returning "*" marks a date it could not convert.
                            strCsvvalue = DateConv(strCsvvalue)

                            If strCsvvalue = "*" Then
                                If IsDBNull(DtCSV("NoteNumber")) Then
                                    MsgBox("In Csv CDNR file,Note Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End

                                Else
                                    MsgBox("Incomplete/Invalid values in Csv CDNR file for Note Number : " & DtCSV("NoteNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End

                                End If
                            End If
                        Case "PlaceOfSupply"
                            If validatePOS(strCsvvalue) = False Then
                                If IsDBNull(DtCSV("PlaceOfSupply")) Then
                                    MsgBox("In Csv CDNR file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv CDNR file for Place Of Supply : " & Chr(34) & strCsvvalue & Chr(34) & "  in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If

                            End If
                            ' The value is reduced by StartLetter(…, 2, "CDNR") before output.
                            strCsvvalue = StartLetter(strCsvvalue, 2, "CDNR")

                        Case "NoteSupplyType"
                            Dim strInvtypval As String = GetInvtypeVal(strCsvvalue)
                            ' An unmapped supply type only shows a message; execution continues
                            ' and the raw CSV value is written.
                            If strInvtypval.Equals("") Then
                                MsgBox("Incomplete/Invalid values in Csv CDNR file for Invoice Type : " & DtCSV("NoteSupplyType") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")

                            Else
                                strCsvvalue = strInvtypval
                            End If


                    End Select


                    Select Case LCase(structarry(0)("datatype1").ToString.Trim)
                        Case "string"
                            strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(strCsvvalue) & ","

                        Case "int"
                            If Not String.IsNullOrEmpty(strCsvvalue) Then
                                strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & strCsvvalue & ","

                            Else
                                ' An empty integer column is written as 0 instead of an empty
                                ' value.
                                strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & 0 & ","
                            End If

                    End Select

                Case "C"

                    If Csvcolname = "ApplicablePercentofTaxRate" AndAlso Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then


                        ' Only 65, 0 or blank are accepted. A value of 65 writes 0.65, 0 or blank
                        ' writes no pair, and anything else ends the program.
                        If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then

                            If DtCSV("ApplicablePercentofTaxRate") = "65" Then

                                Dim decCDNRTaxableValue65 As New Decimal
                                decCDNRTaxableValue65 = 0.65D
                                strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & decCDNRTaxableValue65 & ","

                            End If
                        Else
                            If IsDBNull(DtCSV("InvoiceAdvanceReceiptNumber")) Then

                                MsgBox("In Csv CDNR file,Invoice Advance Receipt Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                End
                            Else
                                MsgBox("Incomplete/Invalid values in Csv CDNR file for Invoice Advance Receipt Number : " & DtCSV("InvoiceAdvanceReceiptNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                End
                            End If
                        End If
                    End If
                    ' A null rate is treated as 0, so the computed tax becomes 0 instead of
                    ' failing.
                    Dim dtRate As New Decimal
                    If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                        dtRate = CDec(DtCSV("Rate"))
                    Else
                        dtRate = 0D
                    End If

                    ' Item number from the rate: 0 gives 1 and 0.25 gives 26. Otherwise the
                    ' whole-number rate is followed by "01", so a rate of 18 gives "1801", which
                    ' becomes 1801.
                    If Csvcolname = "(Incremental field)" Then
                        Dim decinterg As Integer = 0
                        Select Case dtRate
                            Case 0D
                                decinterg = 1
                            Case 0.25D
                                decinterg = 26
                            Case Else

                                decinterg = CInt(CStr(Convert.ToInt32(dtRate)) & "01")
                        End Select
                        strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & decinterg & ","

                    Else
                        ' Intra-state versus inter-state is decided by comparing StartLetter of
                        ' the supplier GSTIN with StartLetter of the place of supply. This branch
                        ' also runs for ApplicablePercentofTaxRate, but it replaces the pair only
                        ' when the JSON field name is camt, samt or iamt.
                        Dim Gstin5 As String = StartLetter(gstin, 2, "CDNR")

                        Dim pos As String = ConvertToString(DtCSV("PlaceOfSupply"))
                        If validatePOS(pos) = False Then
                            If IsDBNull(DtCSV("InvoiceAdvanceReceiptNumber")) Then

                                MsgBox("In Csv CDNR file,Invoice Advance Receipt Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                End
                            Else
                                MsgBox("Incomplete/Invalid values in Csv CDNR file for Invoice Advance Receipt Number : " & DtCSV("InvoiceAdvanceReceiptNumber") & " and ColumnName :  Place Of Supply in Row No. " & DtCSV("seqno") & "")
                                End
                            End If
                        End If



                        Dim posval As String = StartLetter(pos, 2, "CDNR")
                        Dim dtTaxableValue As New Decimal
                        If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                            dtTaxableValue = CDec(DtCSV("TaxableValue"))
                        Else
                            dtTaxableValue = 0D
                        End If

                        If Gstin5 = posval Then
                            Dim decCDNRsgst As New Decimal
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                ' Central and state tax each take half the rate. For example, a
                                ' rate of 18 on 1000 gives 90 each, or 58.5 when the 65% factor
                                ' applies.
                                decCDNRsgst = Math.Round(((dtRate * dtTaxableValue) / 200), 2)
                            Else
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    decCDNRsgst = Math.Round(((dtRate * dtTaxableValue) / 200), 2)
                                Else
                                    decCDNRsgst = Math.Round(((dtRate * dtTaxableValue) / 200) * 0.65, 2)
                                End If
                            End If

                            Select Case structarry(0)("jsonfieldname")
                                Case "camt"
                                    ' The camt row also emits "iamt":0, so an intra-state item
                                    ' still carries all three tax keys.
                                    strjsonvaluepair = AddDoubleQuotesTostr("iamt") & ":" & 0 & "," & AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & decCDNRsgst & ","
                                Case "samt"
                                    strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & decCDNRsgst & ","
                            End Select
                        Else
                            Dim decCDNRiamt As New Decimal
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                ' Integrated tax takes the full rate. For example, a rate of 18 on
                                ' 1000 gives 180, or 117 with the 65% factor.
                                decCDNRiamt = Math.Round(((dtRate * dtTaxableValue) / 100), 2)
                            Else
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    decCDNRiamt = Math.Round(((dtRate * dtTaxableValue) / 100), 2)
                                Else
                                    decCDNRiamt = Math.Round(((dtRate * dtTaxableValue) / 100) * 0.65, 2)

                                End If
                            End If

                            ' Only the iamt row writes output on this path; it adds camt and samt
                            ' as 0, and the camt and samt rows return an empty string.
                            If structarry(0)("jsonfieldname") = "iamt" Then
                                strjsonvaluepair = AddDoubleQuotesTostr(structarry(0)("jsonfieldname")) & ":" & decCDNRiamt & "," & AddDoubleQuotesTostr("camt") & ":" & 0 & "," & AddDoubleQuotesTostr("samt") & ":" & 0 & ","
                            End If

                        End If
                    End If
            End Select
        End If

        Return strjsonvaluepair
    End Function


    ''' <summary>
    ''' Returns "cdnr":[...] with one group per buyer GSTIN/UIN, or an empty string for an empty
    ''' table; gstin is the supplier's own ID, which is passed on for the tax split.
    ''' </summary>
    Public Function CdnrJSONGenerator(ByVal dtCdnr As DataTable, ByVal gstin As String) As String
        Dim dtjsonstructCdnr As DataTable = DtJSONControl.Select("CSVfilename='cdnr'").CopyToDataTable
        dtCdnr = SetColHeadings(dtCdnr, dtjsonstructCdnr)

        dtCdnr = AddSequenceNoColomnDt(dtCdnr)
        Dim Uinrcpntl As New List(Of String)
        Dim strfinalcdnr As String = ""
        If dtCdnr.Rows.Count > 0 Then

            strfinalcdnr = AddDoubleQuotesTostr("cdnr") & ":["

            Uinrcpntl = GetUniquevaluelist(dtCdnr, "GSTINUINofRecipient", "CDNR")

            Dim strGstin As String = ""

            For i = 0 To Uinrcpntl.Count - 1

                ' Any invalid buyer ID ends the program before any of its notes are processed.
                If validateGSTIN(Uinrcpntl(i)) = False Then
                    MsgBox("In Csv CDNR file, GSTIN/UIN of Recipient :" & Chr(34) & Uinrcpntl(i) & Chr(34) & " is invalid.Please check file again.")
                    End

                End If

                Dim Rows() As DataRow = dtCdnr.Select("GSTINUINofRecipient ='" & Uinrcpntl(i) & "'")
                ' strGstin keeps only the text returned by the last call, and that text is what
                ' gets closed into the array below.
                strGstin = ProcessDtCSVJSONCdnr(Uinrcpntl(i), dtjsonstructCdnr, Rows, 0, 0, "GSTINUINofRecipient", "NoteNumber", gstin)
            Next
            ' Removes the final character, the trailing comma, before the closing bracket is
            ' added.
            If strGstin.Length > 0 Then
                strGstin = strGstin.Remove(strGstin.Length - 1)
            End If

            strfinalcdnr += strGstin & "]"

        End If
        Return strfinalcdnr
    End Function

End Class
