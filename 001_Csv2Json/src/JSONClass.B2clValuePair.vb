' Builds one JSON name/value fragment for a single column of one invoice row. A mapping table
' supplies the rules for each spreadsheet column: a JSON field name, a data type and a handling
' method. Method "A" rows copy the cell, validate blanks and dates, and pass place-of-supply
' values through StartLetter before wrapping the value as a string or a number. Method "C" rows
' derive values from the Rate, TaxableValue and ApplicablePercentofTaxRate cells. For B2CL and
' B2CLA files, validation failures show a message naming the invoice number and seqno row and then
' end the program.
Imports System.Data.SqlClient
Imports System.Transactions
Partial Public Class JSONClass


    ''' <summary>
    ''' Returns the fragment for column Csvcolname of row DtCSV. Failure messages appear only when
    ''' CsvFileName is "B2CL" or "B2CLA"; for any other value the validation branches fall through
    ''' silently. Some paths read the seqno, InvoiceNumber or OriginalInvoiceNumber, Rate,
    ''' TaxableValue and ApplicablePercentofTaxRate columns of the row.
    ''' </summary>
    Function getJsonValuePairB2cl(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal CsvFileName As String) As String
        Dim foundrows() As DataRow
        ' The column name is pasted into the filter inside single quotes. This lookup sits outside
        ' the Try, so a filter error here reaches the caller instead of the message box below.
        ' When the mapping table holds several rows for one column, only the first is used.
        foundrows = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim columnValue As String = ""

        Try
            ' With no mapping row for the column, nothing is checked and an empty string is
            ' returned.
            If foundrows.Count > 0 Then

                ' The method code picks the path: "A" takes the value from the cell itself and "C"
                ' computes it. Any other code leaves the result empty.
                Select Case foundrows(0)("method")
                    Case "A"
                        ' The value is trimmed so that a cell holding only spaces counts as blank
                        ' in the check below.
                        columnValue = ConvertToString(DtCSV(Csvcolname)).Trim
                        'B2CL Invoice Number Column Null Validations Starts
                        If columnValue = "" And foundrows(0)("datatype1").ToString.Trim = "String" Then
                            ' A blank cell is rejected only when the mapping's datatype1, once
                            ' trimmed, equals "String" as written here. The message names the
                            ' invoice number when there is one, or reports the missing invoice
                            ' number when that cell itself is null.
                            Select Case CsvFileName
                                Case "B2CL"
                                    If IsDBNull(DtCSV("InvoiceNumber")) Then
                                        ' End terminates the whole application at once. It is not
                                        ' an exception, so the Catch below does not run and no
                                        ' further rows are processed.
                                        MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                        End
                                    Else
                                        MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                        End
                                    End If

                                ' For amendment files the messages refer to the original invoice
                                ' number instead.
                                Case "B2CLA"
                                    If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                        MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                        End
                                    Else
                                        MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                        End
                                    End If
                            End Select

                        End If

                        'B2CL Invoice Number Column Null Validations Ends

                        Select Case Csvcolname

                            ' DateConv returns "*" for a date it cannot accept; otherwise its
                            ' result replaces the cell text and becomes the field value. The same
                            ' check and messages repeat for the original and revised invoice dates
                            ' below.
                            Case "Invoicedate" 'Date conversion
                                columnValue = DateConv(columnValue)
                                If columnValue = "*" Then
                                    Select Case CsvFileName
                                        Case "B2CL"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If

                                        Case "B2CLA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If
                                    End Select

                                End If
                            ' Both place-of-supply columns are passed through StartLetter with 2
                            ' and the file kind, and its result becomes the value.
                            Case "PlaceOfSupply"

                                columnValue = StartLetter(columnValue, 2, CsvFileName)
                            Case "OriginalPlaceOfSupply"

                                columnValue = StartLetter(columnValue, 2, CsvFileName)

                            Case "OriginalInvoicedate" 'Date conversion
                                columnValue = DateConv(columnValue)
                                If columnValue = "*" Then
                                    Select Case CsvFileName
                                        Case "B2CL"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If

                                        Case "B2CLA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If
                                    End Select

                                End If
                            Case "RevisedInvoicedate" 'Date conversion
                                columnValue = DateConv(columnValue)
                                If columnValue = "*" Then
                                    Select Case CsvFileName
                                        Case "B2CL"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If

                                        Case "B2CLA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If
                                    End Select

                                End If
                        End Select
                        'Data Type Conversion
                        Select Case LCase(foundrows(0)("datatype1").ToString.Trim)
                            ' For "string" the value is wrapped by AddDoubleQuotesTostr just like
                            ' the field name, and a colon and trailing comma are added.
                            Case "string"
                                columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) + ":" + AddDoubleQuotesTostr(columnValue) + ","
                            Case "int"
                                ' An "int" value is written bare after the colon, so it has to be
                                ' numeric text already; a blank int cell becomes 0. Any datatype
                                ' other than string or int leaves columnValue as the plain cell
                                ' text, with no field name.
                                If String.IsNullOrEmpty(columnValue) = False Then
                                    columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) + ":" + columnValue + ","

                                Else
                                    columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) & ":0,"
                                End If
                        End Select

                        'End of string JSON Type check  
                    Case "C"


                        ' A null Rate counts as zero, which makes every tax amount below zero and
                        ' gives the incremental field the value 1.
                        Dim rate As Decimal = 0
                        If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                            rate = CDec(DtCSV("Rate"))
                        Else
                            rate = 0
                        End If

                        ' Only 65, 0 or blank are accepted here. 65 emits the factor 0.65, while 0
                        ' or blank emit nothing from this block. Any other value stops the
                        ' program, and a null cell skips the block entirely.
                        If Csvcolname = "ApplicablePercentofTaxRate" Then

                            If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    If DtCSV("ApplicablePercentofTaxRate") = "65" Then

                                        Dim applipercent As Decimal = 0
                                        applipercent = 0.65
                                        columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) + ":" & applipercent & ","

                                    End If
                                Else
                                    Select Case CsvFileName
                                        Case "B2CL"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If

                                        Case "B2CLA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                                End
                                            End If
                                    End Select

                                End If
                            End If

                        End If


                        ' A "y" in either case maps to the fixed code CBW; any other value, or
                        ' null, leaves the result as it was.
                        If Csvcolname = "Suppliescoveredundersection7ofIGSTAct" Then
                            If Not IsDBNull(DtCSV("Suppliescoveredundersection7ofIGSTAct")) Then
                                If CStr(DtCSV("Suppliescoveredundersection7ofIGSTAct")).ToLower = "y" Then

                                    columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) + ":" + AddDoubleQuotesTostr("CBW") + ","

                                End If
                            End If
                        End If


                        ' Only this column takes the rate-code path. Every other "C" column,
                        ' including the two handled above, continues into the tax calculation in
                        ' the Else branch.
                        If Csvcolname = "(Incremental field)" Then

                            Dim Incrementalfield As Integer = 0
                            ' take rate value and validate conditions
                            Select Case rate
                                ' Rate 0 gives code 1 and rate 0.25 gives code 26.
                                Case 0
                                    Incrementalfield = 1
                                Case 0.25
                                    Incrementalfield = 26


                                Case Else
                                    ' For any other rate the code is rate × 100 + 1, as for the two
                                    ' rates above: rate 18 gives 1801, rate 5 gives 501 and rate 2.5
                                    ' gives 251, apart from rate 2's 201.
                                    Incrementalfield = rate * 100 + 1

                            End Select

                            columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) + ":" & Incrementalfield & ","


                        Else
                            '' In CSV File rate value is total of CGST and SGST or IGST and CESS now I need to calculate CGST,SGST or IGST,CESS from Rate value
                            Dim TV As Decimal = 0
                            ' A null TaxableValue counts as zero.
                            Dim tax_amnt As Decimal = 0
                            If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                                TV = CDec(DtCSV("TaxableValue"))
                            Else
                                TV = 0
                            End If
                            tax_amnt = 0
                            '' it means type of tax is Other tax.  (Rate*TaxableValue*1)/100 calculation goes here in this condition.
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                ' With no applicable-percent cell the full rate applies: rate 18
                                ' on a taxable value of 1000 gives 180.00. This is Decimal
                                ' arithmetic, and Math.Round on a Decimal rounds midpoints to
                                ' even. So 18 percent of 1000.25, which is 180.045, becomes
                                ' 180.04.
                                tax_amnt = Math.Round(rate * TV / 100, 2)
                            Else
                                '' it measn type of tax is Other tax.   (Rate*TaxableValue*65)/100 calculation goes here in this condition.
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    ' A 0 or blank percent also takes the full rate.
                                    tax_amnt = Math.Round(rate * TV / 100, 2)
                                Else
                                    ' This branch takes 65 percent of the full-rate tax and rounds
                                    ' after scaling: rate 18 on 1000 gives 180 × 0.65 = 117.00.
                                    ' Outside the ApplicablePercentofTaxRate column itself, every
                                    ' non-blank percent value other than 0 lands here.
                                    tax_amnt = Math.Round(CDec(rate * TV / 100) * 0.65, 2)
                                End If
                            End If
                            '' it means tax type is Intergrated tax
                            'Value got in red Igst is assigned in json Iamt.
                            If foundrows(0)("jsonfieldname") = ("iamt") Then
                                ' Only a mapping whose JSON field is iamt receives the amount,
                                ' written as a bare number. For any other field the amount is
                                ' dropped and columnValue keeps whatever it already held, often an
                                ' empty string.
                                columnValue = AddDoubleQuotesTostr(foundrows(0)("jsonfieldname")) + ":" + tax_amnt.ToString + ","
                            End If
                        End If

                End Select

                ''end conditional part
            End If

        Catch ex As Exception
            ' Exceptions raised after the lookup, such as a missing column or a Rate that CDec
            ' cannot convert, are shown with their stack trace and then swallowed. The function
            ' then returns whatever columnValue held at that point.
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" + vbCrLf + vbCrLf + "STACK_TRACE " & " (" & ex.StackTrace.ToString() & " )")
        End Try


        ' Returns the fragment built above, or an empty string when no branch set it.
        getJsonValuePairB2cl = columnValue


    End Function



End Class
