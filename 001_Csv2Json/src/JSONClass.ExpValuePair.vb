' Maps one column of an export (EXP) or amended-export (EXPA) CSV row to a JSON name/value
' fragment. A structure table row for that column supplies the JSON field name, a datatype and a
' method code. Method A copies the cell's text, first requiring non-empty string values and
' convertible dates. Method C handles the tax-rate percentage column and the integrated tax
' amount, which it computes from the row's Rate, TaxableValue and ExportType. Any failed check
' shows a message box naming the invoice and the seqno row, then ends the whole application, so
' bad data never yields a partial result. A returned fragment has the form name:value followed by
' a comma, and an empty string means the column adds nothing.
Imports System.Data.SqlClient

Partial Public Class JSONClass

    ''' <summary>
    ''' Returns the fragment for one column of one CSV row. DtCSV must contain seqno and the
    ''' invoice-number column for its file type, because the error messages read them directly. Rows
    ''' for method C columns must also contain ExportType, Rate, TaxableValue and
    ''' ApplicablePercentofTaxRate.
    ''' </summary>
    Public Function getJsonValuePairexp(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal CsvFileName As String) As String
        Dim JsonString As String = ""
        ' Only the first matching structure row is used below. If no structure row matches, the
        ' function skips all processing and returns an empty string.
        Dim rows() As DataRow = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")

        If rows.Count > 0 Then
            ' Method codes other than A and C match no case and leave the result empty.
            Select Case rows(0).Item("method")
                Case "A"
                    ' The value is trimmed before any check, so a cell holding only spaces counts
                    ' as empty.
                    Dim csvvalueModi As String = ConvertToString(DtCSV.Item(Csvcolname)).Trim()
                    ' This emptiness check compares datatype1 exactly, and case-sensitively, to
                    ' "String", while the output switch below lowercases it. An empty value for an
                    ' int column passes here and is later written as 0. For a file name other than
                    ' EXP or EXPA, no case matches, so no message is shown and processing
                    ' continues with the empty value.
                    If csvvalueModi = "" And rows(0).Item("datatype1").ToString.Trim() = "String" Then
                        Select Case CsvFileName
                            Case "EXP"
                                ' The first message reports a missing invoice number. The second
                                ' names the bad column and the invoice. End stops the application
                                ' as soon as the user closes the box, so nothing after it runs for
                                ' this row.
                                If IsDBNull(DtCSV.Item("InvoiceNumber")) Then
                                    MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV.Item("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                    End
                                End If

                            ' Amended-export rows are identified by OriginalInvoiceNumber rather
                            ' than InvoiceNumber, in both messages.
                            Case "EXPA"
                                If IsDBNull(DtCSV.Item("OriginalInvoiceNumber")) Then
                                    MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV.Item("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                    End
                                End If

                        End Select
                    End If
                    ' Each date column is replaced by DateConv's result, and a result of "*" is
                    ' treated as an invalid date. An empty date in a String column has already
                    ' stopped the program above, so this branch sees only non-empty text.
                    Select Case Csvcolname
                        Case "Invoicedate"
                            csvvalueModi = DateConv(csvvalueModi)
                            If csvvalueModi = "*" Then
                                Select Case CsvFileName
                                    Case "EXP"
                                        If IsDBNull(DtCSV.Item("InvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV.Item("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                    Case "EXPA"
                                        If IsDBNull(DtCSV.Item("OriginalInvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV.Item("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                End Select
                            End If
                        Case "ShippingBillDate"
                            csvvalueModi = DateConv(csvvalueModi)
                            If csvvalueModi = "*" Then
                                Select Case CsvFileName
                                    Case "EXP"
                                        If IsDBNull(DtCSV.Item("InvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV.Item("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                    Case "EXPA"
                                        If IsDBNull(DtCSV.Item("OriginalInvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV.Item("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                End Select
                            End If
                        ' This applies the same DateConv conversion and "*" check to the original
                        ' invoice date, with the same per-file messages.
                        Case "OriginalInvoicedate"
                            csvvalueModi = DateConv(csvvalueModi)
                            If csvvalueModi = "*" Then
                                Select Case CsvFileName
                                    Case "EXP"
                                        If IsDBNull(DtCSV.Item("InvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV.Item("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                    Case "EXPA"
                                        If IsDBNull(DtCSV.Item("OriginalInvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV.Item("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                End Select
                            End If
                        ' The revised invoice date gets the same conversion and failure handling
                        ' as the other three date columns.
                        Case "RevisedInvoicedate"
                            csvvalueModi = DateConv(csvvalueModi)

                            If csvvalueModi = "*" Then
                                Select Case CsvFileName
                                    Case "EXP"

                                        If IsDBNull(DtCSV.Item("InvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV.Item("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                    Case "EXPA"
                                        If IsDBNull(DtCSV.Item("OriginalInvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV.Item("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                End Select

                            End If

                    End Select
                    ' The datatype decides how the value is written. For a string field, the field
                    ' name and the value both pass through AddDoubleQuotesTostr. For an int field,
                    ' a cell of 12 is written bare after the field name as :12, and an empty cell
                    ' as :0. Any other datatype produces no fragment, so the column is left out of
                    ' the output.
                    Select Case LCase(rows(0).Item("datatype1").ToString.Trim())
                        Case "string"
                            JsonString = AddDoubleQuotesTostr(rows(0).Item("jsonfieldname")) & ":" & AddDoubleQuotesTostr(csvvalueModi) & ","
                        Case "int"
                            If Not String.IsNullOrEmpty(csvvalueModi) Then
                                JsonString = AddDoubleQuotesTostr(rows(0).Item("jsonfieldname")) & ":" & csvvalueModi & ","
                            Else
                                JsonString = AddDoubleQuotesTostr(rows(0).Item("jsonfieldname")) & ":0,"
                            End If

                    End Select

                ' Method C covers the tax-rate percentage column and any computed-amount columns.
                ' The tax calculation after this block runs for every method C column, but only a
                ' field named iamt outputs its result.
                Case "C"
                    If Csvcolname = "ApplicablePercentofTaxRate" Then
                        If Not IsDBNull(DtCSV.Item("ApplicablePercentofTaxRate")) Then
                            ' Only 65, 0 or a blank cell is accepted, and any other percentage
                            ' stops the program with a message. Of the accepted values, only 65
                            ' produces a fragment, written as the factor 0.65. A 0 or blank cell
                            ' passes validation but leaves the field out. A null cell skips this
                            ' check entirely.
                            If (DtCSV.Item("ApplicablePercentofTaxRate") = "65") Or (DtCSV.Item("ApplicablePercentofTaxRate") = "0") Or DtCSV.Item("ApplicablePercentofTaxRate").trim = "" Then
                                Select Case DtCSV.Item("ApplicablePercentofTaxRate")
                                    Case "65"
                                        Dim AppRate As Decimal = Nothing
                                        AppRate = 0.65
                                        JsonString = AddDoubleQuotesTostr(rows(0).Item("jsonfieldname")) & ":" & AppRate & ","
                                End Select
                            Else
                                ' This is reached for any other percentage, such as 50. The
                                ' message then names ApplicablePercentofTaxRate as the bad column.
                                Select Case CsvFileName
                                    Case "EXP"
                                        If IsDBNull(DtCSV.Item("InvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV.Item("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                    Case "EXPA"
                                        If IsDBNull(DtCSV.Item("OriginalInvoiceNumber")) Then
                                            MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV.Item("seqno") & " Please check file again.")
                                            End
                                        Else
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV.Item("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV.Item("seqno") & "")
                                            End
                                        End If

                                End Select
                            End If
                        End If

                    End If
                    ' ExportType is compared below without trimming and case-sensitively. A null or
                    ' blank Rate or TaxableValue becomes 0, which makes the computed tax 0.
                    Dim ExportType As String = ConvertToString(DtCSV.Item("ExportType"))
                    Dim ExchangeRate As Decimal = Nothing
                    ExchangeRate = If(ConvertToString(DtCSV.Item("Rate")).Trim() <> "", DtCSV.Item("Rate"), 0)

                    Dim TaxableValue As Decimal = Nothing
                    TaxableValue = If(ConvertToString(DtCSV.Item("TaxableValue")).Trim() <> "", DtCSV.Item("TaxableValue"), 0)

                    Dim IGST As Decimal = Nothing
                    ' Rows exported as WOPAY carry no integrated tax, whatever their rate or
                    ' percentage cell holds.
                    If ExportType = "WOPAY" Then
                        IGST = 0
                    Else
                        ' Rate is a percent of TaxableValue: a Rate of 18 on 1000 gives 18 * 1000
                        ' / 100 = 180.00. Math.Round on a Decimal rounds midpoints to even, so an
                        ' unrounded 0.125 becomes 0.12.
                        If IsDBNull(DtCSV.Item("ApplicablePercentofTaxRate")) Then

                            IGST = Math.Round((ExchangeRate * TaxableValue) / 100, 2)
                        ElseIf (DtCSV.Item("ApplicablePercentofTaxRate") = "0") Or (DtCSV.Item("ApplicablePercentofTaxRate").trim = "") Then
                            IGST = Math.Round((ExchangeRate * TaxableValue) / 100, 2)
                        Else
                            ' Any other percentage value reaching this line has already passed the
                            ' check above, which for a percentage column means it was 65. The full
                            ' amount is scaled by 0.65, so 180 becomes 117.00. The scaled amount
                            ' is rounded to two places.
                            IGST = Math.Round(((ExchangeRate * TaxableValue) / 100) * 0.65, 2)
                        End If
                    End If
                    ' For a field named iamt, this replaces any fragment set earlier, so that
                    ' field's output is always the computed tax. Other method C fields keep
                    ' whatever the percentage block produced, or nothing.
                    If rows(0).Item("jsonfieldname") = "iamt" Then
                        JsonString = AddDoubleQuotesTostr(rows(0).Item("jsonfieldname")) & ":" & IGST & ","
                    End If

            End Select
        End If
        ' The result is empty if no structure row matched, if the method or datatype was not
        ' handled, or if a method C field produced nothing.
        Return JsonString
    End Function

End Class
