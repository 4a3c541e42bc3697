' Builds the "txpda" array of a goods-and-services tax return as JSON text from amended
' advance-adjustment rows. TxpdaJSONGenerator takes the control rows for "txpda", groups the data
' rows by OriginalMonth and then by OriginalPlaceOfSupply, and hands each group to
' ProcessDtCSVJSONTxpda. That method walks the control rows in order, opens a nested array at the
' "levelfield" row, and asks getJsonValuePairtxpda for each "name":value pair. Output builds up in
' the shared field strfinalTxpda, which is appended to across calls and not cleared here, so each
' call returns everything built so far. Bad input shows a message box and ends the process with
' End.
Imports System.IO
Imports System.Security.Permissions
Imports System.Net.Mail
Imports System.Data.OleDb

Partial Public Class JSONClass

    ''' <summary>
    ''' Returns one "jsonfield":value pair with a trailing comma, or an empty string when the column
    ''' has no control row, the method is neither "A" nor "C", or no case below matches.
    ''' </summary>
    Function getJsonValuePairtxpda(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal GSTIN As String) As String
        Dim datatype As String
        Dim dtrowsModi() As DataRow
        Dim res As String = ""
        dtrowsModi = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        If dtrowsModi.Count > 0 Then
            Dim mtd As Object
            mtd = dtrowsModi(0)("method")
            If mtd = "A" Then
                datatype = ConvertToString(DtCSV(Csvcolname)).Trim

                ' An empty value in a String-typed "A" field stops the run, and the message
                ' depends on whether the row's place of supply is null.
                If datatype = "" And dtrowsModi(0)("datatype1").ToString.Trim = "String" Then

                    If IsDBNull(DtCSV("OriginalPlaceOfSupply")) Then
                        MsgBox("In Csv AADJA file,Original Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                        End
                    Else
                        MsgBox("Incomplete/Invalid values in Csv AADJA file for Original Place Of Supply : " & DtCSV("OriginalPlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                        End
                    End If

                End If
                Select Case Csvcolname
                    Case "OriginalPlaceOfSupply"
                        ' The place of supply is passed through StartLetter with length 2, the
                        ' same call used on GSTIN below, so both values are written and compared
                        ' in the same short form.
                        datatype = StartLetter(datatype, 2, "AADJA")
                End Select
                ' Matching is case-insensitive; an empty int becomes 0, and any other datatype1
                ' writes nothing.
                Select Case LCase(dtrowsModi(0)("datatype1").ToString.Trim)
                    Case "string"
                        res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(datatype) & ","
                    Case "int"

                        If Not String.IsNullOrEmpty(datatype) Then
                            res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & datatype & ","
                        Else
                            res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":0,"
                        End If
                End Select
            ElseIf mtd = "C" Then

                If Csvcolname = "ApplicablePercentofTaxRate" Then


                    'Partial Adjustment purpose 65%
                    If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                        ' Only "65", "0" or blank are accepted; anything else stops the run, and
                        ' only "65" writes a value.
                        If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                            'do nothing

                            If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                Dim dec1 As Decimal = Nothing


                                ' 650 / 10^3 gives 0.65, so a rate share of "65" is written as
                                ' 0.65.
                                dec1 = New Decimal(650 / 10 ^ 3)

                                res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & dec1 & ","
                            End If


                        Else
                            If IsDBNull(DtCSV("OriginalPlaceOfSupply")) Then
                                MsgBox("In Csv AADJA file,Original Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                End

                            Else
                                MsgBox("Incomplete/Invalid values in Csv AADJA file for Original Place Of Supply : " & DtCSV("OriginalPlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                End
                            End If
                        End If
                    End If




                End If


                'End Partial Adjustment

                Dim POSCSV As String = ConvertToString(DtCSV("OriginalPlaceOfSupply"))


                ' Supply type comes from the short forms of the place of supply and the GSTIN: if
                ' both give "27", the pair is "INTRA"; if they differ, it is "INTER".
                If Csvcolname = "GstPos" Then

                    Dim posshort As String = StartLetter(POSCSV, 2, "AADJA")
                    Dim gstinshort As String = StartLetter(GSTIN, 2, "AADJA")
                    Dim i2iflag As String = ""
                    If posshort = gstinshort Then
                        i2iflag = "INTRA"
                    Else
                        i2iflag = "INTER"
                    End If
                    res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(i2iflag) & ","

                ElseIf Csvcolname = "MonthYear" Then
                    Dim calmon As String = ConvertToString(DtCSV("OriginalMonth"))
                    ' The month name is parsed inside a fixed date, so for "April" the string
                    ' "1April1990" gives month 4, padded below to "04"; a name that does not parse
                    ' throws.
                    Dim Monthno As String = Date.Parse("1" + calmon + "1990").Month.ToString
                    If Monthno.Length = 1 Then
                        Monthno = "0" & Monthno & ""
                    End If
                    Dim finyear As String = ConvertToString(DtCSV("FinancialYear"))
                    ' The month comes first and the year after it, so month 4 of "2017-18" gives
                    ' "042017"; January to March lie in the second year, so month 1 gives "012018".
                    Dim ShortYear = StartLetter(finyear, 4, "AADJA")
                    If CInt(Monthno) < 4 Then ShortYear = CStr(CInt(ShortYear) + 1)

                    Dim FinalMnth = Monthno & ShortYear & ""
                    res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(FinalMnth) & ","
                Else
                    Dim POSDt As String = StartLetter(POSCSV, 2, "AADJA")
                    Dim gstinshort As String = StartLetter(GSTIN, 2, "AADJA")

                    ' A Decimal set to Nothing is 0, so a null Rate or GrossAdvanceAdjusted
                    ' produces a tax amount of 0.
                    Dim Rate As Decimal = Nothing
                    If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                        Rate = DtCSV("Rate")
                    Else
                        Rate = Nothing
                    End If

                    Dim ReceivableValue As Decimal = Nothing
                    If ConvertToString(DtCSV("GrossAdvanceAdjusted")).Trim() <> "" Then
                        ReceivableValue = DtCSV("GrossAdvanceAdjusted")
                    Else
                        ReceivableValue = Nothing
                    End If


                    ' Within one state, tax is split into equal central and state parts (divided
                    ' by 200); otherwise one integrated amount is divided by 100. For Rate 18 and
                    ' gross 1000, camt = samt = 90, or 58.5 at 65%; the integrated amount is 180,
                    ' or 117 at 65%.
                    If POSDt = gstinshort Then

                        Dim camt As Decimal = Nothing

                        If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                            camt = Math.Round(((Rate * ReceivableValue) / 200), 2)
                        Else
                            If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                camt = Math.Round(((Rate * ReceivableValue) / 200), 2)
                            Else
                                '65%
                                camt = Math.Round(((Rate * ReceivableValue) / 200) * (65 / 100), 2)
                            End If
                        End If
                        ' camt and samt both receive the same halved amount.
                        Select Case dtrowsModi(0)("jsonfieldname")
                            Case "camt"
                                res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & camt & ","
                            Case "samt"
                                res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & camt & ","
                        End Select
                    Else
                        Dim iamt As Decimal = Nothing
                        If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                            iamt = Math.Round(((Rate * ReceivableValue) / 100), 2)
                        Else
                            If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                iamt = Math.Round(((Rate * ReceivableValue) / 100), 2)
                            Else
                                '65% IGST
                                iamt = Math.Round(((Rate * ReceivableValue) / 100) * (65 / 100), 2)
                            End If
                        End If

                        ' Only iamt is written here, so camt or samt fields give nothing for
                        ' inter-state rows, and iamt gives nothing for intra-state rows.
                        Select Case dtrowsModi(0)("jsonfieldname")
                            Case "iamt"
                                res = AddDoubleQuotesTostr(dtrowsModi(0)("jsonfieldname")) & ":" & iamt & ","
                        End Select
                    End If

                End If
            End If
        End If

        Return res
    End Function
    ' b2cs, cdnr , htransb2b, txpda, 'b2cl,b2b, exp, txpd, at
    Function TxpdaJSONGenerator(ByVal dttxpda As DataTable, ByVal GSTIN As String) As String

        Dim DttxpdaJSONControl As DataTable
        ' CopyToDataTable throws if no control row has CSVfilename 'txpda'.
        DttxpdaJSONControl = DtJSONControl.Select("CSVfilename='txpda'").CopyToDataTable

        dttxpda = SetColHeadings(dttxpda, DttxpdaJSONControl)
        ' The row messages in getJsonValuePairtxpda read a seqno column, so the table passed on
        ' must carry one.
        dttxpda = AddSequenceNoColomnDt(dttxpda)
        Dim sortarray As New List(Of String)
        Dim strfinal As String = ""
        ' An empty table returns an empty string rather than an empty "txpda" array.
        If dttxpda.Rows.Count > 0 Then
            strfinal = AddDoubleQuotesTostr("txpda") & ":["

            sortarray = GetUniquevaluelist(dttxpda, "OriginalMonth", "AADJA")

            Dim final As String = ""
            For i As Integer = 0 To sortarray.Count - 1

                Dim firstsortarrayfilter() As DataRow = dttxpda.Select("OriginalMonth='" & sortarray(i) & "'")

                ' Places of supply are taken only from rows of the current month, so each
                ' month/place pair becomes one group.
                Dim sortarray1 As List(Of String) = getUniquevalueforvaluelist(sortarray(i), firstsortarrayfilter, "OriginalMonth", "OriginalPlaceOfSupply", "AADJA")

                For j As Integer = 0 To sortarray1.Count - 1
                    ' An invalid place of supply stops the run before any output is built for its
                    ' group.
                    If validatePOS(sortarray1(j)) = False Then
                        MsgBox("In Csv AADJA file, Original Place Of Supply :""" & sortarray1(j) & """ is invalid.Please check file again.")
                        End
                    End If

                    Dim dtrowsChild() As DataRow = firstsortarrayfilter.CopyToDataTable.Select("OriginalPlaceOfSupply ='" & sortarray1(j) & "'")
                    ' Each call returns the whole buffer, so overwriting final still leaves it
                    ' holding every group once the loops finish.
                    final = ProcessDtCSVJSONTxpda(sortarray1(j), DttxpdaJSONControl, dtrowsChild, 0, 0, "OriginalPlaceOfSupply", GSTIN)

                Next
            Next

            If final.Length > 0 Then
                ' Removes the comma after the last group's closing "]}".
                final = final.Remove(final.Length - 1)
            End If

            strfinal = strfinal & final & "]"
        End If
        Return strfinal
    End Function

    ''' <summary>
    ''' Writes one group: ctin is the group's value in column firstsortvalue, startIndex is the
    ''' first control row to process, and dtB2Bcsv1 picks the data row whose values fill fields that
    ''' come before the nested array.
    ''' </summary>
    Function ProcessDtCSVJSONTxpda(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv() As DataRow, ByVal startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal GSTIN As String) As String

        ' Stays -1 until a levelfield row is met; after that it marks the first control row of the
        ' nested array.
        Dim tempfieldno As Integer = -1

        For k As Integer = startIndex To dtjsoncsv.Rows.Count - 1
            ' Any control row named "levelfield" opens a nested array named by its jsonfieldname
            ' instead of writing a value.
            If Not LCase(dtjsoncsv.Rows(k)("csvcolname")) = "levelfield" Then
                Dim csvcolname As String = dtjsoncsv.Rows(k)("CSVcolName")
                Dim tempstr As String = ""
                Dim tempdt As New DataTable
                ' CopyToDataTable throws on an empty row array, so every group needs at least one
                ' row.
                tempdt = dtB2Bcsv.CopyToDataTable

                ' At the first field after levelfield, each matching row gets its own braces and a
                ' recursive call that starts at this control row with tempfieldno reset, writing
                ' the fields to the end. The trailing comma is then removed, "]}," closes the
                ' array and the group, and k jumps to the end so this loop stops.
                If k = tempfieldno Then
                    Dim dtrows3() As DataRow = tempdt.Select(firstsortvalue & "='" & ctin & "'")
                    For i1 As Integer = 0 To dtrows3.Length - 1
                        strfinalTxpda = strfinalTxpda & "{"
                        ProcessDtCSVJSONTxpda(ctin, dtjsoncsv, dtrows3, k, i1, firstsortvalue, GSTIN)
                        strfinalTxpda = strfinalTxpda & "},"
                    Next

                    strfinalTxpda = strfinalTxpda.Remove(strfinalTxpda.Length - 1)
                    strfinalTxpda = strfinalTxpda & "]},"
                    k = dtjsoncsv.Rows.Count - 1
                Else
                    ' The last field drops its trailing comma so the object closes cleanly; a last
                    ' field that gives no pair drops the comma of the pair before it instead.
                    If k = dtjsoncsv.Rows.Count - 1 Then
                        tempstr = getJsonValuePairtxpda(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                        If tempstr = "" Then strfinalTxpda = strfinalTxpda.Remove(strfinalTxpda.Length - 1) Else tempstr = tempstr.Remove(tempstr.Length - 1)
                    ElseIf k = 0 Then
                        ' Only control row 0 opens the group object; with control rows [f0,
                        ' levelfield, f2] and two data rows, the output is
                        ' {"f0":v,"name":[{"f2":v},{"f2":v}]},.
                        tempstr = "{" & getJsonValuePairtxpda(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                    Else
                        tempstr = getJsonValuePairtxpda(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                    End If

                    strfinalTxpda = strfinalTxpda & tempstr
                End If

            Else
                Dim parentname = ""
                parentname = dtjsoncsv.Rows(k)("jsonfieldname")

                parentname = AddDoubleQuotesTostr(parentname) & ":["
                tempfieldno = k + 1
                strfinalTxpda = strfinalTxpda & parentname
            End If

        Next
        ' Returns the whole shared buffer, not just this group's text.
        Return strfinalTxpda
    End Function

End Class
