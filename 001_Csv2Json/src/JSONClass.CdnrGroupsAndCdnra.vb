' Builds JSON text by walking a control table, DtJSONControl, whose rows map each CSV column to a
' JSON key, a method and a data type, with "levelfield" rows marking where a nested array or
' object opens. CdnraJSONGenerator groups rows by recipient GSTIN and hands each group to
' ProcessDtCSVJSONCdnra. That walker recurses once per group value and once per item row, and
' getJsonValuePairCdnra renders each key-value pair. Output goes into the shared fields
' strfinalCdnr and strfinalCdnra, so recursive calls append in call order and their return values
' serve only the outermost caller. Each rendered pair ends with a comma, which the walkers trim
' before closing a container.
Imports System.IO
Imports System.Data.OleDb
Partial Public Class JSONClass

    ''' <summary>
    ''' Emits control rows from startIndex onward for the data rows in dtB2Bcsv, taking plain fields
    ''' from row dtB2Bcsv1. Nesting happens by calling itself with a narrower row set and a later
    ''' startIndex.
    ''' </summary>
    Public Function ProcessDtCSVJSONCdnr(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow(), startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal secondsortvalue As String, gstin As String) As String

        Dim jsonvalue As String
        ' Index of the control row just after an array-opening "levelfield"; -1 means no grouping
        ' is pending in this call, so a recursive call first emits its startIndex row as a plain
        ' field.
        Dim itmstart As Integer = -1
        For rowcnt As Integer = startIndex To dtjsoncsv.Rows.Count - 1
            Dim rowconcat As DataRow = dtjsoncsv.Rows(rowcnt)

            If Not LCase(rowconcat.Item("csvcolname")) = "levelfield" Then
                Dim strcol As String
                strcol = dtjsoncsv.Rows(rowcnt).Item("CSVcolName")

                Dim dtB2Bfinal As New DataTable
                ' CopyToDataTable throws on an empty array, so every call needs at least one data
                ' row.
                dtB2Bfinal = dtB2Bcsv.CopyToDataTable

                jsonvalue = ""

                ' The first column after an array opener decides how the array is split: one
                ' object per source row for "(Incremental field)", otherwise one object per
                ' distinct value of that column.
                If rowcnt = itmstart Then

                    Dim grpvlu As List(Of String)
                    grpvlu = getUniquevalueforvaluelist(ctin, dtB2Bcsv, firstsortvalue, secondsortvalue, "CDNR")

                    If strcol = "(Incremental field)" Then

                        Dim dtB2Bcsvfinalarr() As DataRow
                        ' Here ctin carries the parent group's value, for example a note number,
                        ' so this picks that group's rows; each one becomes an item object whose
                        ' fields come from that row.
                        dtB2Bcsvfinalarr = dtB2Bfinal.Select(secondsortvalue & "=" & "'" & ctin & "'")
                        For CountGrp = 0 To dtB2Bcsvfinalarr.Length - 1
                            strfinalCdnr = strfinalCdnr & "{"
                            ProcessDtCSVJSONCdnr(ctin, dtjsoncsv, dtB2Bcsvfinalarr, rowcnt, CountGrp, firstsortvalue, secondsortvalue, gstin)
                            ' "}}" closes the item's "itm_det" object and then the item object
                            ' itself.
                            strfinalCdnr = strfinalCdnr & "}},"
                        Next

                        ' Drops the comma after the last item. The caller appends the closing
                        ' "]}".
                        strfinalCdnr = strfinalCdnr.Remove(strfinalCdnr.Length - 1)

                        ' The recursive calls have already emitted every remaining control row, so
                        ' the loop is pushed to its end to stop this pass from emitting them
                        ' again.
                        rowcnt = dtjsoncsv.Rows.Count - 1
                    Else

                        For CountGrp = 0 To grpvlu.Count - 1
                            Dim dtB2Bcsvfinalarr() As DataRow
                            strfinalCdnr = strfinalCdnr & "{"
                            ' Rows sharing the group value become one nested object, and the
                            ' recursive call emits that object's keys, starting with the group
                            ' column itself.
                            dtB2Bcsvfinalarr = dtB2Bfinal.Select(strcol & "=" & "'" & grpvlu(CountGrp) & "'")
                            ProcessDtCSVJSONCdnr(grpvlu(CountGrp), dtjsoncsv, dtB2Bcsvfinalarr, rowcnt, 0, firstsortvalue, secondsortvalue, gstin)
                            ' "]}" closes the array opened inside the recursion and then this
                            ' group's object.
                            strfinalCdnr = strfinalCdnr & "]},"
                        Next

                        strfinalCdnr = strfinalCdnr.Remove(strfinalCdnr.Length - 1)
                        ' Closes this level's array and the enclosing object; the trailing comma
                        ' is left for the next sibling or for the generator to trim.
                        strfinalCdnr = strfinalCdnr & "]},"
                        rowcnt = dtjsoncsv.Rows.Count - 1
                    End If
                Else
                    ' The last control row ends an object, so its trailing comma is removed; row 0
                    ' starts the outermost object, so an opening brace goes before it.
                    If rowcnt = (dtjsoncsv.Rows.Count - 1) Then
                        jsonvalue = getJsonValuePairCdnr(strcol, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), gstin)
                        jsonvalue = jsonvalue.Remove(jsonvalue.Length - 1)
                    ElseIf rowcnt = 0 Then
                        jsonvalue = "{" & getJsonValuePairCdnr(strcol, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), gstin)
                    Else
                        jsonvalue = getJsonValuePairCdnr(strcol, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), gstin)
                    End If
                    strfinalCdnr = strfinalCdnr & jsonvalue
                End If

            Else
                Dim jsonfieldval As String
                jsonfieldval = ""
                jsonfieldval = dtjsoncsv.Rows(rowcnt).Item("jsonfieldname")

                ' "itm_det" opens an object and does not start grouping; every other level field
                ' opens an array and arms grouping on the next control row.
                If jsonfieldval = "itm_det" Then
                    jsonfieldval = AddDoubleQuotesTostr(jsonfieldval) & ":{"
                Else
                    jsonfieldval = AddDoubleQuotesTostr(jsonfieldval) & ":["
                    itmstart = rowcnt + 1
                End If
                strfinalCdnr = strfinalCdnr & jsonfieldval
            End If

        Next
        ProcessDtCSVJSONCdnr = strfinalCdnr
    End Function

    ''' <summary>
    ''' Renders one CSV column of one row as a "key":value pair with a trailing comma, following the
    ''' control row for that column. It returns an empty string when the column has no control row
    ''' or the rule emits nothing. On invalid input it shows a message and ends the program with
    ''' End.
    ''' </summary>
    Function getJsonValuePairCdnra(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow) As String
        Dim DRjson() As DataRow
        ' Only the first matching control row is used if a column is listed more than once.
        DRjson = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")

        Dim strAns As String = ""

        If DRjson.Count > 0 Then

            ' "A" copies the CSV value with formatting; "C" computes the value from other columns
            ' of the same row.
            Select Case DRjson(0).Item("method")

                Case "A"
                    Dim strcsvColValue As String = ConvertToString(DtCSV(Csvcolname)).Trim
                    ' An empty value is fatal only for string-typed columns; empty int columns
                    ' fall through and become 0 below. The message depends on whether the row's
                    ' original invoice number is present, so the user can find the row.
                    If strcsvColValue = "" And (DRjson(0).Item("datatype1").ToString.Trim = "String") Then
                        If (IsDBNull(DtCSV("OriginalInvoiceAdvanceReceiptNumber"))) Then
                            MsgBox("In Csv CDNRA file,Original Invoice Advance Receipt Number cannot be empty" & "in Row No. " & DtCSV("seqno") & " Please check file again.")
                            End
                        Else
                            MsgBox("Incomplete/Invalid values in Csv CDNRA file for Original Invoice Advance Receipt Number : " & DtCSV("OriginalInvoiceAdvanceReceiptNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                            End
                        End If

                    End If
                    Select Case Csvcolname
                        ' DateConv returns "*" for a value it cannot convert, and the same fatal
                        ' check as an empty string applies to each of these three date columns.
                        Case "OriginalNoteRefundVoucherdate"
                            strcsvColValue = DateConv(strcsvColValue)
                            If (strcsvColValue = "*") Then
                                If (IsDBNull(DtCSV("OriginalInvoiceAdvanceReceiptNumber"))) Then
                                    MsgBox("In Csv CDNRA file,Original Invoice Advance Receipt Number cannot be empty" & "in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv CDNRA file for Original Invoice Advance Receipt Number : " & DtCSV("OriginalInvoiceAdvanceReceiptNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If
                            End If

                        Case "RevisedNoteRefundVoucherdate"

                            strcsvColValue = DateConv(strcsvColValue)
                            If (strcsvColValue = "*") Then
                                If (IsDBNull(DtCSV("OriginalInvoiceAdvanceReceiptNumber"))) Then
                                    MsgBox("In Csv CDNRA file,Original Invoice Advance Receipt Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv CDNRA file for Original Invoice Advance Receipt Number : " & DtCSV("OriginalInvoiceAdvanceReceiptNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If
                            End If

                        Case "OriginalInvoiceAdvanceReceiptdate"

                            strcsvColValue = DateConv(strcsvColValue)
                            If (strcsvColValue = "*") Then
                                If (IsDBNull(DtCSV("OriginalInvoiceAdvanceReceiptNumber"))) Then
                                    MsgBox("In Csv CDNRA file,Original Invoice Advance Receipt Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv CDNRA file for Original Invoice Advance Receipt Number : " & DtCSV("OriginalInvoiceAdvanceReceiptNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If
                            End If
                    End Select

                    ' Strings are quoted, while ints are written as the raw trimmed text, unquoted
                    ' and unchecked.
                    Select Case LCase(DRjson(0).Item("datatype1").ToString.Trim)
                        Case "string"
                            strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & AddDoubleQuotesTostr(strcsvColValue) & ","
                        Case "int"
                            If Not String.IsNullOrEmpty(strcsvColValue) Then
                                strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & strcsvColValue & ","
                            Else
                                strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":0,"
                            End If

                    End Select

                ' Computed columns: the percent flag, the item number, and the central, state or
                ' integrated tax amount.
                Case "C"
                    If Csvcolname = "ApplicablePercentofTaxRate" Then
                        If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                            ' Only "65", "0" or blank are accepted. "65" emits 0.65, "0" or blank
                            ' emits nothing, and any other value ends the program. A DBNull value
                            ' skips the check entirely.
                            If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                    Dim StrVar As Decimal = New Decimal
                                    StrVar = 0.65D
                                    strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & StrVar & ","
                                End If
                            Else
                                If IsDBNull(DtCSV("OriginalInvoiceAdvanceReceiptNumber")) Then
                                    MsgBox("In Csv CDNRA file,Original Invoice Advance Receipt Number cannot be empty" & "in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv CDNRA file for Original Invoice Advance Receipt Number : " & DtCSV("OriginalInvoiceAdvanceReceiptNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If

                            End If
                        End If
                    End If

                    ' A missing rate counts as zero, so every tax amount computed from it becomes
                    ' 0.
                    Dim decRate As Decimal = New Decimal
                    If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                        decRate = DtCSV("Rate")
                    Else
                        decRate = New Decimal
                    End If

                    If Csvcolname = "(Incremental field)" Then
                        Dim intInvNo As Integer

                        intInvNo = 0
                        ' Item number derived from the rate: 0 gives 1, 0.25 gives 26, and
                        ' otherwise the rate is rounded to an integer and "01" is appended as text
                        ' before conversion back to Integer. For example, 18 gives "1801" and then
                        ' 1801, and 5 gives 501.
                        Select Case decRate
                            Case 0
                                intInvNo = 1
                            Case 0.25D
                                intInvNo = 26
                            Case Else
                                intInvNo = Convert.ToInt32(decRate) & "01"
                        End Select
                        strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & intInvNo & ","
                    Else


                        ' Any supply type other than exactly "Intra State" is treated as
                        ' inter-state.
                        Dim strSupplyType As String
                        strSupplyType = ConvertToString(DtCSV("SupplyType"))

                        Dim decVal As Decimal = New Decimal
                        If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                            decVal = DtCSV("TaxableValue")
                        Else
                            decVal = New Decimal
                        End If

                        ' Intra-state tax is split evenly between central and state, hence the
                        ' divisor 200. For example, rate 18 on value 1000 gives 90 each, or 58.5
                        ' each when the 65 percent flag is set. Math.Round rounds ties to even.
                        If strSupplyType = "Intra State" Then
                            Dim halfTax As Decimal = New Decimal
                            halfTax = New Decimal
                            If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    halfTax = Math.Round(decRate * decVal / 200, 2)
                                Else
                                    halfTax = Math.Round((decRate * decVal / 200) * 0.65, 2)
                                End If

                            Else
                                halfTax = Math.Round(decRate * decVal / 200, 2)
                            End If

                            ' strAns changes only for camt or samt, so a value set earlier, such
                            ' as the 0.65 for the percent column, is kept.
                            Select Case DRjson(0).Item("jsonfieldname")
                                Case "camt"
                                    strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & halfTax & ","
                                Case "samt"
                                    strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & halfTax & ","
                            End Select

                        Else
                            ' Inter-state tax is the full amount as one integrated figure. For
                            ' example, rate 18 on value 1000 gives 180, or 117 with the 65 percent
                            ' flag.
                            Dim Tax As Decimal = New Decimal
                            Tax = New Decimal
                            If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then

                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    Tax = Math.Round(decRate * decVal / 100, 2)
                                Else
                                    Tax = Math.Round((decRate * decVal / 100) * 0.65, 2)
                                End If

                            Else
                                Tax = Math.Round(decRate * decVal / 100, 2)
                            End If

                            If DRjson(0).Item("jsonfieldname") = "iamt" Then
                                strAns = AddDoubleQuotesTostr(DRjson(0).Item("jsonfieldname")) & ":" & Tax & ","
                            End If
                        End If

                    End If

            End Select

        End If
        ' Callers depend on the trailing comma and remove it only after the last field of an
        ' object.
        Return strAns
    End Function


    ''' <summary>
    ''' Returns "cdnra":[ followed by one object per recipient and a closing ], or an empty string
    ''' when the table has no rows.
    ''' </summary>
    Function CdnraJSONGenerator(ByVal dtCdnra As DataTable) As String

        Dim dtjsoncsvCdnra As DataTable
        ' CopyToDataTable throws if the control table has no cdnra rows.
        dtjsoncsvCdnra = (DtJSONControl.Select("CSVfilename='cdnra'")).CopyToDataTable

        'set headings and Add Sequence No colomn to  dtCdnra
        dtCdnra = SetColHeadings(dtCdnra, dtjsoncsvCdnra)
        ' Adds the seqno column that the error messages use to report row numbers.
        dtCdnra = AddSequenceNoColomnDt(dtCdnra)


        Dim strdtCDNRA As String


        strdtCDNRA = ""

        If dtCdnra.Rows.Count > 0 Then


            strdtCDNRA = AddDoubleQuotesTostr("cdnra") & ":["

            Dim GstinuniqueList As List(Of String)

            GstinuniqueList = GetUniquevaluelist(dtCdnra, "GSTINUINofRecipient", "CDNRA")
            Dim strb2bGstin As String = ""
            For i = 0 To GstinuniqueList.Count - 1



                ' Any invalid recipient GSTIN ends the program before output for that recipient is
                ' built.
                If validateGSTIN(GstinuniqueList(i)) = False Then
                    MsgBox("In Csv CDNRA file, GSTIN/UIN of Recipient :" & Chr(34) & GstinuniqueList(i) & Chr(34) & " is invalid.Please check file again.")
                    End
                End If
                Dim DRB2BnewstarrGstin() As DataRow

                DRB2BnewstarrGstin = dtCdnra.Select("GSTINUINofRecipient" & " ='" & GstinuniqueList(i) & "'")

                ' Recipient objects are grouped by original note number. The returned text is the
                ' whole accumulated buffer, so after the loop strb2bGstin holds every recipient,
                ' not only the last one.
                strb2bGstin = ProcessDtCSVJSONCdnra(GstinuniqueList(i), dtjsoncsvCdnra, DRB2BnewstarrGstin, 0, 0, "GSTINUINofRecipient", "OriginalNoteRefundVoucherNumber")

            Next
            ' Removes the comma left after the last recipient object.
            If strb2bGstin.Length > 0 Then
                strb2bGstin = strb2bGstin.Remove(strb2bGstin.Length - 1)
            End If

            strdtCDNRA = strdtCDNRA & strb2bGstin & "]"

        End If

        CdnraJSONGenerator = strdtCDNRA


    End Function


    ''' <summary>
    ''' Same walk as ProcessDtCSVJSONCdnr, but it appends to strfinalCdnra and renders pairs through
    ''' getJsonValuePairCdnra, which takes no GSTIN argument.
    ''' </summary>
    Public Function ProcessDtCSVJSONCdnra(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow(), startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal secondsortvalue As String) As String

        Dim jsonvalue As String
        Dim itmstart As Integer = -1

        For rowcnt As Integer = startIndex To dtjsoncsv.Rows.Count - 1
            Dim rowconcat As DataRow = dtjsoncsv.Rows(rowcnt)

            If Not LCase(rowconcat.Item("csvcolname")) = "levelfield" Then
                Dim strcol As String
                strcol = ConvertToString(dtjsoncsv.Rows(rowcnt).Item("CSVcolName"))

                Dim dtB2Bfinal As New DataTable
                dtB2Bfinal = dtB2Bcsv.CopyToDataTable

                jsonvalue = ""


                ' As in the CDNR walker, the first column after an array opener picks either
                ' per-row items or per-value groups.
                If rowcnt = itmstart Then

                    Dim grpvlu As List(Of String)
                    grpvlu = getUniquevalueforvaluelist(ctin, dtB2Bcsv, firstsortvalue, secondsortvalue, "CDNRA")

                    If strcol = "(Incremental field)" Then


                        Dim dtB2Bcsvfinalarr() As DataRow
                        ' ctin here is the note number passed down from the group level, so only
                        ' that note's rows become items.
                        dtB2Bcsvfinalarr = dtB2Bfinal.Select(secondsortvalue & "=" & "'" & ctin & "'")
                        For CountGrp = 0 To dtB2Bcsvfinalarr.Length - 1
                            strfinalCdnra = strfinalCdnra & "{"
                            ProcessDtCSVJSONCdnra(ctin, dtjsoncsv, dtB2Bcsvfinalarr, rowcnt, CountGrp, firstsortvalue, secondsortvalue)
                            strfinalCdnra = strfinalCdnra & "}},"
                        Next
                        strfinalCdnra = strfinalCdnra.Remove(strfinalCdnra.Length - 1)

                        ' Ends this pass because the recursive calls have already emitted the
                        ' remaining control rows for every group.
                        rowcnt = dtjsoncsv.Rows.Count - 1
                    Else

                        For CountGrp = 0 To grpvlu.Count - 1
                            Dim dtB2Bcsvfinalarr() As DataRow
                            strfinalCdnra = strfinalCdnra & "{"
                            dtB2Bcsvfinalarr = dtB2Bfinal.Select(strcol & "=" & "'" & grpvlu(CountGrp) & "'")
                            ' The recursive call writes into strfinalCdnra directly, and its
                            ' return value is not used.
                            ProcessDtCSVJSONCdnra(grpvlu(CountGrp), dtjsoncsv, dtB2Bcsvfinalarr, rowcnt, 0, firstsortvalue, secondsortvalue)

                            strfinalCdnra = strfinalCdnra & "]},"
                        Next

                        strfinalCdnra = strfinalCdnra.Remove(strfinalCdnra.Length - 1)
                        ' Closes the note array and the recipient object; CdnraJSONGenerator trims
                        ' the final comma.
                        strfinalCdnra = strfinalCdnra & "]},"
                        rowcnt = dtjsoncsv.Rows.Count - 1
                    End If
                Else
                    ' The last control row drops its trailing comma, and row 0 opens the recipient
                    ' object with a brace.
                    If rowcnt = (dtjsoncsv.Rows.Count - 1) Then
                        jsonvalue = getJsonValuePairCdnra(strcol, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1))
                        jsonvalue = jsonvalue.Remove(jsonvalue.Length - 1)
                    ElseIf rowcnt = 0 Then
                        jsonvalue = "{" & getJsonValuePairCdnra(strcol, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1))
                    Else
                        jsonvalue = getJsonValuePairCdnra(strcol, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1))
                    End If
                    strfinalCdnra = strfinalCdnra & jsonvalue
                End If

            Else
                Dim jsonfieldval As String
                jsonfieldval = ""
                jsonfieldval = dtjsoncsv.Rows(rowcnt).Item("jsonfieldname")

                ' "itm_det" opens an object; any other level field opens an array and sets
                ' grouping to start on the next control row.
                If jsonfieldval = "itm_det" Then
                    jsonfieldval = AddDoubleQuotesTostr(jsonfieldval) & ":{"
                Else
                    jsonfieldval = AddDoubleQuotesTostr(jsonfieldval) & ":["
                    itmstart = rowcnt + 1
                End If
                strfinalCdnra = strfinalCdnra & jsonfieldval
            End If

        Next
        ' Returns the whole shared buffer, not only the text this call added.
        ProcessDtCSVJSONCdnra = strfinalCdnra
    End Function

End Class
