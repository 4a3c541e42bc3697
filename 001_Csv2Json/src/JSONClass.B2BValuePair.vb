' Builds the JSON name/value text for one spreadsheet cell, steered by a mapping table whose row
' for that column gives the JSON field name, a data type and a method code. Method A copies the
' cell value after checking or converting dates, place of supply, invoice type and unit codes.
' Method C works out a tax figure from the row's Rate, TaxableValue and ApplicablePercentofTaxRate
' columns, then emits it as central and state halves or as one integrated amount. Each emitted
' pair ends with a comma, so a caller can join the pieces for every column of a row. For most bad
' values in a B2B, B2BA or HSN sheet it shows a message naming the row's seqno and key value, then
' stops the whole program with End.
Imports System
Imports System.IO
Imports System.Data
Imports System.Linq

Partial Public Class JSONClass
    ''' <summary>
    ''' Returns "" when the mapping table has no row for the column, or when the method code is
    ''' neither "A" nor "C". Gstin is used only in method C, where its leading characters are
    ''' compared with the place of supply. CsvFileName picks which key column the error messages
    ''' quote.
    ''' </summary>
    Public Function getJsonValuePair(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal Gstin As String,ByVal CsvFileName As String) As String
        ' Single quotes in the column name are doubled so the DataTable filter expression stays a
        ' valid string literal, e.g. O'Brien becomes 'O''Brien'. Only the first matching row is
        ' used later.
        Dim dr As DataRow() = DtjsonStruc.[Select]("csvcolname ='" & Replace(Csvcolname, "'", "''") & "'")

        ' Accumulates the output; every pair appended below carries its own trailing comma.
        Dim strjval As String = ""

        Try
            If dr.Count > 0 Then
                ' The method code decides between a direct copy of the cell ("A") and a computed
                ' tax value ("C").
                Dim method As String = ConvertToString(dr(0)("method"))

                Select Case method
                    Case "A"
                        ' Trimmed here, so a cell holding only spaces counts as empty in the check
                        ' below.
                        Dim ColString As String = ConvertToString(DtCSV(Csvcolname)).Trim
                        ' An empty value is rejected only when the mapped type is String. Int
                        ' columns fall through and are later written as 0. Sheets other than B2B,
                        ' B2BA and HSN get no message and carry on with the empty string.
                        If ColString = "" And dr(0)("datatype1").ToString.Trim = "String" Then
                            Select Case CsvFileName
                                Case "B2B"
                                    ' The message depends on whether the key column itself is
                                    ' null, so the user can tell a missing key from a bad value in
                                    ' another column. End stops the program at once; nothing after
                                    ' it in this method runs.
                                    If IsDBNull(DtCSV("InvoiceNumber")) Then
                                        MsgBox("In Csv " & CsvFileName & " file, Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                        End
                                    Else
                                        MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & "  in Row No. " & DtCSV("seqno") & ""
                                                  )
                                        End
                                    End If
                                ' Amendment rows are identified by their original invoice number
                                ' rather than the current one.
                                Case "B2BA"
                                    If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                        MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                        End
                                    Else

                                        MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                  & " in Row No. " & DtCSV("seqno") & ""
                                                  )
                                        End
                                    End If

                                ' HSN summary rows are identified by their goods code.
                                Case "HSN"

                                    If IsDBNull(DtCSV("HSN")) Then
                                        MsgBox("In Csv " & CsvFileName & " file,HSN Cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                        End
                                    Else
                                        MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for HSN : " & DtCSV("HSN") & " and ColumnName : " & Csvcolname & "" _
                                                & " in Row No. " & DtCSV("seqno") & ""
                                                )
                                        End
                                    End If

                            End Select
                        End If

                        ' Columns that need checking or reshaping are handled here; any other
                        ' column keeps its trimmed text.
                        Select Case Csvcolname
                            Case "Invoicedate"
                                ' DateConv signals a date it cannot accept by returning "*", which
                                ' the next line checks. Otherwise its result replaces the cell
                                ' text.
                                ColString = DateConv(ColString)
                                ' The same three-sheet error handling as for empty values is
                                ' repeated for each date column, with End after every message.
                                If ColString = "*" Then
                                    Select Case CsvFileName
                                        Case "B2B"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                     & " in Row No. " & DtCSV("seqno") & ""
                                                     )
                                                End
                                            End If
                                        Case "B2BA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else

                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                         & " in Row No. " & DtCSV("seqno") & ""
                                                         )
                                                End
                                            End If
                                        Case "HSN"

                                            If IsDBNull(DtCSV("HSN")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,HSN Cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for HSN : " & DtCSV("HSN") & " and ColumnName : " & Csvcolname & "" _
                                                        & " in Row No. " & DtCSV("seqno") & ""
                                                        )
                                                End
                                            End If

                                    End Select
                                End If
                            ' Original invoice dates on amendment sheets go through the same
                            ' conversion and error path as invoice dates.
                            Case "OriginalInvoicedate"
                                ColString = DateConv(ColString)
                                If ColString = "*" Then
                                    Select Case CsvFileName
                                        Case "B2B"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                     & " in Row No. " & DtCSV("seqno") & ""
                                                     )
                                                End
                                            End If
                                        Case "B2BA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else

                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                         & " in Row No. " & DtCSV("seqno") & ""
                                                         )
                                                End
                                            End If
                                        Case "HSN"

                                            If IsDBNull(DtCSV("HSN")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,HSN Cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for HSN : " & DtCSV("HSN") & " and ColumnName : " & Csvcolname & "" _
                                                        & " in Row No. " & DtCSV("seqno") & ""
                                                        )
                                                End
                                            End If

                                    End Select
                                End If
                            ' Revised invoice dates follow the same conversion and "*" check.
                            Case "RevisedInvoicedate"
                                ColString = DateConv(ColString)
                                If ColString = "*" Then
                                    Select Case CsvFileName
                                        Case "B2B"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                     & " in Row No. " & DtCSV("seqno") & ""
                                                     )
                                                End
                                            End If
                                        Case "B2BA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else

                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                         & " in Row No. " & DtCSV("seqno") & ""
                                                         )
                                                End
                                            End If
                                        Case "HSN"

                                            If IsDBNull(DtCSV("HSN")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,HSN Cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for HSN : " & DtCSV("HSN") & " and ColumnName : " & Csvcolname & "" _
                                                        & " in Row No. " & DtCSV("seqno") & ""
                                                        )
                                                End
                                            End If

                                    End Select
                                End If
                            ' There is no HSN branch here, so a place of supply that fails
                            ' validatePOS on an HSN sheet raises no message.
                            Case "PlaceOfSupply"
                                If validatePOS(ColString) = False Then
                                    Select Case CsvFileName
                                        Case "B2B"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                     & " in Row No. " & DtCSV("seqno") & ""
                                                     )
                                                End
                                            End If

                                        Case "B2BA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else

                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                         & " in Row No. " & DtCSV("seqno") & ""
                                                         )
                                                End
                                            End If

                                    End Select
                                End If

                                ' The value is reduced with StartLetter and a length of 2. Method
                                ' C applies the same call to both the identifier and the place of
                                ' supply, so the two stay comparable.
                                ColString = StartLetter(ColString, 2,CsvFileName)


                            ' A readable invoice type is swapped for the code that GetInvtypeVal
                            ' returns.
                            Case "InvoiceType"

                                Dim InvTypeVal As String = GetInvtypeVal(ColString)
                                ' An empty result means the type was not recognised. Only a
                                ' message is shown here, with no End, so the method carries on and
                                ' emits the raw text.
                                If InvTypeVal.Equals("") Then
                                    Select Case CsvFileName
                                        Case "B2B"
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Type : " & DtCSV("InvoiceType") & " and ColumnName : " & Csvcolname & "" _
                                                        & " in Row No. " & DtCSV("seqno") & ""
                                                        )
                                        Case "B2BA"
                                            MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Type : " & DtCSV("InvoiceType") & " and ColumnName : " & Csvcolname & "" _
                                                        & " in Row No. " & DtCSV("seqno") & ""
                                                        )
                                    End Select
                                Else
                                    ColString = InvTypeVal
                                End If
                            ' Unit codes are reduced with StartLetter and a length of 3.
                            Case "UQC"
                                ColString = StartLetter(ColString, 3,CsvFileName)
                        End Select

                        ' The mapped type is lower-cased, so "String", "STRING" and "string" all
                        ' match. A type other than string or int emits nothing for this column.
                        Dim prop As String = LCase(dr(0)("datatype1").ToString.Trim)

                        Select Case prop
                            Case "string"
                                ' String values are written quoted; numeric-looking text stays a
                                ' JSON string here.
                                strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(ColString) & ","
                            Case "int"
                                ' Int values are written without quotes, and an empty cell becomes
                                ' 0 so the JSON stays well formed. The text itself is not checked
                                ' for being numeric.
                                If Not (String.IsNullOrEmpty(ColString)) Then
                                    strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & ColString & ","
                                Else
                                    strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":0,"
                                End If

                        End Select


                    ' Computed tax fields. Every path below reads Rate, TaxableValue,
                    ' PlaceOfSupply and ApplicablePercentofTaxRate from the same row, so those
                    ' columns must exist in DtCSV.
                    Case "C"

                        Dim Drate As Decimal = 0.0
                        ' A missing rate counts as 0, which gives a tax of 0 and, for the item
                        ' number below, the value 1.
                        If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                            Drate = DtCSV("Rate")
                        Else
                            Drate = 0.0
                        End If


                        ' Only three values are accepted for the applicable percentage: "65", "0"
                        ' or blank. A null cell skips the check and emits nothing.
                        If Csvcolname = "ApplicablePercentofTaxRate" Then
                            If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    ' Only "65" emits this field, written as the fraction 0.65.
                                    ' "0" and blank emit nothing, so the field is simply absent
                                    ' from the JSON.
                                    If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                        Dim AppPercOftax As Decimal = 0.0
                                        AppPercOftax = 0.65
                                        strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & AppPercOftax & ","

                                    End If

                                Else
                                    ' Any other percentage is fatal: the message names the row and
                                    ' End stops the program.
                                    Select Case CsvFileName
                                        Case "B2B"
                                            If IsDBNull(DtCSV("InvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Invoice Number : " & DtCSV("InvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                     & " in Row No. " & DtCSV("seqno") & ""
                                                     )
                                                End
                                            End If

                                        Case "B2BA"
                                            If IsDBNull(DtCSV("OriginalInvoiceNumber")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,Original Invoice Number cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else

                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for Original Invoice Number : " & DtCSV("OriginalInvoiceNumber") & " and ColumnName : " & Csvcolname & "" _
                                                         & " in Row No. " & DtCSV("seqno") & ""
                                                         )
                                                End
                                            End If
                                        Case "HSN"

                                            If IsDBNull(DtCSV("HSN")) Then
                                                MsgBox("In Csv " & CsvFileName & " file,HSN Cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                                End
                                            Else
                                                MsgBox("Incomplete/Invalid values in Csv " & CsvFileName & " file for HSN : " & DtCSV("HSN") & " and ColumnName : " & Csvcolname & "" _
                                                        & " in Row No. " & DtCSV("seqno") & ""
                                                        )
                                                End
                                            End If

                                    End Select
                                End If
                            End If
                        End If

                        ' This part also runs for the ApplicablePercentofTaxRate column. Its JSON
                        ' field name is not camt, samt or iamt, so the tax branch adds nothing
                        ' more for it.
                        Dim jsvalues As Integer = 0
                        ' The item number is derived from the rate, not from a counter.
                        If Csvcolname = "(Incremental field)" Then
                            Select Case Drate

                                ' A zero rate maps to 1 and a 0.25 rate to 26, since the general
                                ' rule below cannot express a fractional rate.
                                Case 0D
                                    jsvalues = 1
                                Case 0.25D
                                    jsvalues = 26
                                Case Else
                                    ' The code is rate × 100 + 1, as for the two rates above: rate
                                    ' 18 gives 1801, rate 5 gives 501 and rate 2.5 gives 251, apart
                                    ' from rate 2's 201.
                                    jsvalues = Drate * 100 + 1
                            End Select

                            strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & jsvalues & ","
                        Else

                            ' Intra-state and inter-state supply are told apart by comparing the
                            ' first two characters (through StartLetter) of the supplier
                            ' identifier with those of the place of supply.
                            Dim sgst As String = StartLetter(Gstin, 2, CsvFileName)
                            Dim tgst As String = ConvertToString(DtCSV("PlaceOfSupply"))
                            Dim pos As String = StartLetter(tgst, 2, CsvFileName)
                            Dim Taxablevalue As Decimal = 0
                            ' A missing taxable value counts as 0, so every tax amount for the row
                            ' comes out as 0.
                            If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                                Taxablevalue = DtCSV("TaxableValue")
                            Else
                                Taxablevalue = 0
                            End If

                            ' Same prefix means the tax is split equally into central and state
                            ' parts.
                            If sgst = pos Then
                                Dim tax As Decimal = 0

                                If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) = True Then
                                    ' Dividing by 200 gives half of rate percent. Rate 18 on a
                                    ' taxable value of 1000 gives 18*1000/200 = 90 each for camt
                                    ' and samt.
                                    tax = (Drate * Taxablevalue) / 200
                                    tax = Math.Round(tax, 2)

                                Else
                                    ' "0" or blank means the full rate. Any other value, such as
                                    ' "65", scales the half-share by 0.65.
                                    If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                        tax = (Drate * Taxablevalue) / 200
                                        tax = Math.Round(tax, 2)
                                    Else
                                        tax = (Drate * Taxablevalue) / 200
                                        ' Passes through Double for the 0.65 multiplication before
                                        ' being stored back as Decimal. For rate 18 on 1000: 90 *
                                        ' 0.65 = 58.5.
                                        tax = Convert.ToDouble(tax) * 0.65
                                        tax = Math.Round(tax, 2)
                                    End If
                                End If

                                ' Only camt and samt columns emit anything in the same-prefix
                                ' case; an iamt column adds nothing.
                                Select Case dr(0)("jsonfieldname")
                                    Case "camt"
                                        ' The integrated amount is written as 0 together with
                                        ' camt, so a row whose mapping includes a camt column gets
                                        ' iamt once without needing its own iamt column.
                                        strjval += AddDoubleQuotesTostr("iamt") & ":0,"
                                        strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & tax & ","
                                    Case "samt"
                                        strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & tax & ","
                                End Select

                            Else
                                ' Different prefixes mean a single integrated tax on the full
                                ' rate.
                                Dim tax As Decimal = 0
                                If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) = True Then
                                    ' Dividing by 100 gives the full rate percent: rate 18 on 1000
                                    ' gives 180.
                                    tax = (Drate * Taxablevalue) / 100
                                    tax = Math.Round(tax, 2)
                                Else
                                    If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                        tax = (Drate * Taxablevalue) / 100
                                        tax = Math.Round(tax, 2)
                                    Else
                                        ' A non-zero, non-blank percentage scales the full amount
                                        ' by 0.65: 180 becomes 117.
                                        tax = (Drate * Taxablevalue) / 100
                                        tax = Convert.ToDouble(tax) * 0.65
                                        tax = Math.Round(tax, 2)
                                    End If
                                End If

                                ' Only the iamt column emits here, and it writes camt and samt as
                                ' 0 alongside it. Columns mapped to camt or samt add nothing in
                                ' this case.
                                If dr(0)("jsonfieldname") = "iamt" Then
                                    strjval += AddDoubleQuotesTostr(dr(0)("jsonfieldname")) & ":" & tax & "," & AddDoubleQuotesTostr("camt") & ":0," & AddDoubleQuotesTostr("samt") & ":0,"
                                End If
                            End If
                        End If


                End Select
            End If
        Catch ex As Exception
            ' Any runtime error, for example a missing column name or a value that cannot be
            ' converted to Decimal, is shown with its stack trace. The method then returns
            ' whatever pairs it had built so far, possibly "".
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        ' The pieces end in a comma and carry no braces, so the caller must wrap them and remove
        ' the final comma to get valid JSON.
        Return strjval
    End Function


End Class
