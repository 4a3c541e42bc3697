' Turns one cell of a credit/debit note CSV row into a single JSON name/value fragment, using a
' structure table that maps each CSV column name to a JSON field name, a method code and a data
' type. Method "A" copies the cell, reformats date columns, and quotes it or defaults it by data
' type. Method "C" derives a value instead: a fixed 0.65 factor, an item number built from the
' rate, or the tax amount from rate and taxable value. When a check fails, a message box names the
' file, voucher number, column and row, and the program then ends at once. Each fragment ends with
' a comma so fragments can be joined, and an empty string means nothing is emitted for that
' column.
Partial Public Class JSONClass

    ''' <summary>
    ''' CsvFileName selects the error wording and key column: "CDNUR" rows are identified by
    ''' NoteRefundVoucherNumber, "CDURA" rows by OriginalNoteRefundVoucherNumber. Any other name
    ''' skips every error message and carries on with whatever value it has.
    ''' </summary>
    Public Function getJsonValuePairCdnur(Csvcolname As String, DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal CsvFileName As String) As String


        ' The filter expression is built by concatenating the column name into quotes. When
        ' several structure rows match, only the first is used below.
        Dim JsonStrucrows() As DataRow = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim strJsonValue As String = ""



        ' A column with no structure row falls straight through to the return and yields "".
        If JsonStrucrows.Count > 0 Then

            ' Method "A" takes the value from the CSV cell and method "C" computes it. Any other
            ' method code leaves the result empty.
            Select Case JsonStrucrows(0).Item("method")


                Case "A"
                    ' The value is trimmed before any check, so a cell holding only spaces counts
                    ' as empty.
                    Dim CsvColvalue As String = ConvertToString(DtCSV(Csvcolname)).Trim
                    ' This comparison is case-sensitive ("String"), unlike the lower-cased type
                    ' switch further down. Because "And" evaluates both sides, datatype1 is read
                    ' even when the value is not empty.
                    If (CsvColvalue = "" And JsonStrucrows(0).Item("datatype1").ToString.Trim = "String") Then
                        Select Case CsvFileName
                            Case "CDNUR"
                                ' If the voucher number is itself missing, the message says so
                                ' rather than naming the column, because there is no voucher to
                                ' quote.
                                If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                    MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If
                            ' Same pattern for the amended-note file, keyed by the original
                            ' voucher number instead.
                            Case "CDURA"
                                If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                    MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If


                        End Select

                    End If

                    ' Only these five date columns are reformatted. Every other "A" column goes
                    ' through unchanged.
                    Select Case Csvcolname
                        Case "NoteRefundVoucherdate"
                            ' An empty date goes through DateConv too. It is only caught here if
                            ' DateConv returns "*", which this code treats as the invalid marker.
                            CsvColvalue = DateConv(CsvColvalue)
                            If CsvColvalue = "*" Then
                                Select Case CsvFileName
                                    Case "CDNUR"
                                        If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Case "CDURA"
                                        If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                End Select

                            End If

                        ' Same conversion and "*" check as the voucher date, repeated for the
                        ' invoice/advance receipt date.
                        Case "InvoiceAdvanceReceiptdate"
                            CsvColvalue = DateConv(CsvColvalue)
                            If CsvColvalue = "*" Then
                                Select Case CsvFileName
                                    Case "CDNUR"
                                        If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Case "CDURA"
                                        If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                End Select

                            End If

                        ' Same conversion and check for the original voucher date.
                        Case "OriginalNoteRefundVoucherdate"
                            CsvColvalue = DateConv(CsvColvalue)
                            If CsvColvalue = "*" Then
                                Select Case CsvFileName
                                    Case "CDNUR"
                                        If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Case "CDURA"
                                        If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                End Select
                            End If

                        ' Same conversion and check for the revised voucher date.
                        Case "RevisedNoteRefundVoucherdate"
                            CsvColvalue = DateConv(CsvColvalue)
                            If CsvColvalue = "*" Then
                                Select Case CsvFileName
                                    Case "CDNUR"
                                        If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Case "CDURA"
                                        If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                End Select

                            End If

                        ' Same conversion and check for the original invoice/advance receipt date.
                        Case "OriginalInvoiceAdvanceReceiptdate"
                            CsvColvalue = DateConv(CsvColvalue)
                            If CsvColvalue = "*" Then
                                Select Case CsvFileName
                                    Case "CDNUR"
                                        If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Case "CDURA"
                                        If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                End Select

                            End If
                    End Select


                    ' The type name is lower-cased here, so "String", "string" and "STRING" all
                    ' match. A type other than string or int emits nothing.
                    Select Case LCase(JsonStrucrows(0).Item("datatype1").ToString.Trim)
                        Case "string"
                            ' Example: jsonfieldname nt_num with value 123 gives "nt_num":"123",
                            ' with a trailing comma.
                            strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":" & AddDoubleQuotesTostr(CsvColvalue) & ","
                        Case "int"
                            ' Int values are written unquoted and exactly as read, with no numeric
                            ' check.
                            If Not String.IsNullOrEmpty(CsvColvalue) Then
                                strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":" & CsvColvalue & ","
                            Else
                                ' An empty int cell becomes 0 rather than an error, unlike empty
                                ' strings.
                                strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":0,"
                            End If

                    End Select

                ' Everything in this branch runs for every "C" column. The rate and tax amount
                ' below are computed even when only the factor or the item number is emitted.
                Case "C"

                    ' The only accepted entries are "65", "0" or blank. Any other entry stops the
                    ' program. This check runs only when the column itself is being converted.
                    If Csvcolname = "ApplicablePercentofTaxRate" Then
                        If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                            ' "Or" is not short-circuited, so .trim is called on the value even
                            ' when an earlier comparison already matched.
                            If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                ' Only "65" emits a field, and it is written as the factor 0.65.
                                ' "0" or blank leaves the result empty, so the field is left out
                                ' of the JSON.
                                If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                    Dim result As Decimal = New Decimal()
                                    result = 0.65D
                                    strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":" & result & ","
                                End If
                            Else
                                ' Reached only for an entry other than 65, 0 or blank, for example
                                ' "50". The file name picks the message and the program ends.
                                Select Case CsvFileName
                                    Case "CDNUR"
                                        If IsDBNull(DtCSV("NoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Note Refund Voucher Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Note Refund Voucher Number : " & DtCSV("NoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Case "CDURA"
                                        If IsDBNull(DtCSV("OriginalNoteRefundVoucherNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,OriginalNoteRefundVoucherNumber cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for OriginalNoteRefundVoucherNumber : " & DtCSV("OriginalNoteRefundVoucherNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                End Select


                            End If
                        End If
                    End If

                    '##################################################################
                    Dim Rate As Decimal = New Decimal()
                    ' A missing rate counts as 0, which in turn gives item number 1 and a tax
                    ' amount of 0.
                    If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                        Rate = DtCSV("Rate")
                    Else
                        Rate = 0.0
                    End If


                    ' A fixed pseudo-column name, not a real CSV header. Its value is generated
                    ' from the rate alone.
                    If Csvcolname = "(Incremental field)" Then

                        Dim Increfield As Integer = 0
                        Dim intvalue As Integer = Convert.ToInt32(Rate)
                        If intvalue = 0 Then
                            Increfield = 1
                        Else
                            ' The rate's integer part has "01" appended as text, and the result is
                            ' converted back to Integer. Rate 18 gives 1801 and rate 5 gives 501.
                            ' Convert.ToInt32 rounds half to even, so rate 12.5 gives 1201.
                            Increfield = Convert.ToInt32(Rate) & "01"
                        End If
                        strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":" & Increfield & ","
                    Else


                        ' A missing taxable value counts as 0, so the tax amount becomes 0.
                        Dim TaxableValue As Decimal = New Decimal()
                        If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                            TaxableValue = DtCSV("TaxableValue")
                        Else
                            TaxableValue = 0.0
                        End If

                        Dim retiveTaxAmount As Decimal = New Decimal()
                        ' This branch applies to every computed column, not just the percent
                        ' column. Here any entry other than null, "0" or blank gets the 0.65
                        ' factor, because the 65-only check above ran only for that column.
                        If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                            retiveTaxAmount = Math.Round((Rate * TaxableValue / 100), 2)
                        Else
                            ' Example: rate 18 and taxable value 1000 give 180.00 at full rate.
                            ' Math.Round on Decimal rounds half to even at two places.
                            If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                retiveTaxAmount = Math.Round((Rate * TaxableValue / 100), 2)
                            Else
                                ' With the 65 entry the same row gives 180 × 0.65 = 117.00, computed
                                ' and rounded in Decimal.
                                retiveTaxAmount = Math.Round((Rate * TaxableValue / 100) * 0.65D, 2)
                            End If
                        End If

                        ' Of the computed tax fields, only "iamt" is emitted. Any other "C" column
                        ' not handled above returns "".
                        If JsonStrucrows(0).Item("jsonfieldname") = "iamt" Then

                            ' An EXPWOP row always reports zero integrated tax, whatever rate and
                            ' taxable value it holds.
                            If ConvertToString(DtCSV("URType")) = "EXPWOP" Then
                                strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":0,"
                            Else
                                strJsonValue = AddDoubleQuotesTostr(JsonStrucrows(0).Item("jsonfieldname")) & ":" & retiveTaxAmount & ","
                            End If

                        End If
                    End If
            End Select
        End If
        ' Returns "" in every case where nothing was emitted: no structure row, an unknown method
        ' or data type, a percent entry of "0" or blank, or an unhandled computed field.
        Return strJsonValue
    End Function


End Class
