' Converts advance-tax rows into the "ata" JSON array by walking a control table. Each control row
' maps a CSV column to a JSON field name, a method code ("A" copies a cell, "C" computes a value)
' and a data type. AtaJSONGenerator groups the rows by original month and then by place of supply,
' and hands each group to ProcessDtCSVJSONAta. That method writes the group object and, after the
' control table's level row, one nested object per data row, taking each field's text from
' getJsonValuePairAta. All text goes into the shared strfinalAta field, and invalid input shows a
' message box and ends the program.
Imports System.Dynamic
Imports System.Data.Common

Partial Public Class JSONClass
#Region "ATA"

    Public Function AtaJSONGenerator(ByVal dtata As DataTable, ByVal GSTIN As String) As String

        ' CopyToDataTable throws when no control row has CSVfilename 'ata', so the control table
        ' must define this section.
        Dim dtAtaControl As DataTable = DtJSONControl.Select("CSVfilename='ata'").CopyToDataTable()

        dtata = SetColHeadings(dtata, dtAtaControl)

        dtata = AddSequenceNoColomnDt(dtata)






        Dim AtaStr As String = ""

        If dtata.Rows.Count > 0 Then

            AtaStr = AddDoubleQuotesTostr("ata") & ":["

            ' Each distinct month is one outer pass; month and place values are placed inside
            ' filter expressions between single quotes.
            Dim OriginalMalist As List(Of String) = GetUniquevaluelist(dtata, "OriginalMonth", "ATA")
            Dim strdtata As String = ""

            For k = 0 To OriginalMalist.Count - 1


                Dim monthwisedata() = dtata.Select("OriginalMonth='" & OriginalMalist(k) & "'")
                Dim originalPos As List(Of String) = getUniquevalueforvaluelist(OriginalMalist(k), monthwisedata, "OriginalMonth", "OriginalPlaceOfSupply", "ATA")

                For j = 0 To originalPos.Count - 1
                    ' An invalid place of supply stops the whole program through End, so no
                    ' partial JSON is returned.
                    Dim Posresult As Boolean = validatePOS(originalPos(j))
                    If Posresult = False Then
                        MsgBox("In Csv ATA file, Original Place Of Supply :""" & originalPos(j) & """ is invalid.Please check file again.")
                        End
                    End If


                    Dim monthwisedataStr() = monthwisedata.CopyToDataTable.Select("OriginalPlaceOfSupply ='" & originalPos(j) & "'")

                    ' Each call appends to strfinalAta and returns the whole accumulated text, so
                    ' strdtata after the last call holds every group. The indexes 0, 0 mean: start
                    ' at the first control row and take group-level fields from the group's first
                    ' data row.
                    strdtata = ProcessDtCSVJSONAta(originalPos(j), dtAtaControl, monthwisedataStr, 0, 0, "OriginalPlaceOfSupply", GSTIN)

                Next

            Next
            ' Each group ends with "}," so the last comma is dropped before the array is closed;
            ' with no rows the method returns an empty string rather than an empty array.
            If strdtata.Length > 0 Then
                strdtata = strdtata.Remove(strdtata.Length - 1)
            End If

            AtaStr = AtaStr & strdtata & "]"


        End If

        Return AtaStr

    End Function


    ''' <summary>
    ''' Writes one JSON object for a group of rows sharing a place of supply. Fields before the
    ''' levelfield control row come from data row dtB2Bcsv1, and the levelfield row opens an array.
    ''' At the next control row the method calls itself once per data row, turning the remaining
    ''' control rows into one item object each. With two rows the output is {group
    ''' fields,"name":[{row 0 items},{row 1 items}]},.
    ''' </summary>
    Function ProcessDtCSVJSONAta(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow(), ByVal startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal GSTIN As String) As String

        ' -1 never equals a loop index, so item output starts only after a levelfield row sets
        ' this.
        Dim FlagGenerateLevelName As Integer = -1

        For i = startIndex To dtjsoncsv.Rows.Count - 1

            If Not LCase(dtjsoncsv.Rows(i).Item("csvcolname")) = "levelfield" Then

                Dim strfinalB2B As String = ""
                Dim keyStrB2B As String = dtjsoncsv.Rows(i).Item("CSVcolName")
                Dim strB2B As String = ""
                Dim dtB2B As New DataTable
                dtB2B = dtB2Bcsv.CopyToDataTable()

                ' Reached at the control row after levelfield; the filter on firstsortvalue keeps
                ' the group's rows, which all share ctin because the caller filtered on it.
                If i = FlagGenerateLevelName Then
                    Dim dtB2BRow() As DataRow = dtB2B.Select(firstsortvalue & "='" & ctin & "'")


                    For j As Integer = 0 To dtB2BRow.Length - 1

                        strfinalAta = strfinalAta & "{"
                        ' The recursive call starts at this same control row with its own flag of
                        ' -1, so it writes plain fields for row j and, not being at index 0, adds
                        ' no opening brace. Its return value is ignored because the text is
                        ' already in strfinalAta.
                        ProcessDtCSVJSONAta(ctin, dtjsoncsv, dtB2BRow, i, j, firstsortvalue, GSTIN)
                        strfinalAta = strfinalAta & "},"

                    Next
                    ' Drops the comma after the last item, then closes both the array and the
                    ' group object.
                    strfinalAta = strfinalAta.Remove(strfinalAta.Length - 1)
                    strfinalAta = strfinalAta & "]},"


                    ' Moving the index to the end stops this loop, since the recursive calls have
                    ' already written the remaining control rows.
                    i = dtjsoncsv.Rows.Count - 1
                ElseIf i = dtjsoncsv.Rows.Count - 1 Then


                    ' The last control row's field loses its trailing comma so the enclosing brace
                    ' can follow directly.
                    strB2B = getJsonValuePairAta(keyStrB2B, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                    strB2B = strB2B.Remove(strB2B.Length - 1)

                ElseIf i = 0 Then
                    ' Only the first control row of a top-level call opens the group object.
                    strB2B = "{" & getJsonValuePairAta(keyStrB2B, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)

                Else
                    strB2B = getJsonValuePairAta(keyStrB2B, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                End If
                strfinalAta = strfinalAta & strB2B

            Else

                Dim strfinalB2B As String = ""
                strfinalB2B = dtjsoncsv.Rows(i).Item("jsonfieldname")
                strfinalB2B = AddDoubleQuotesTostr(strfinalB2B) & ":["
                ' Marks the next control row as the point where per-row items begin.
                FlagGenerateLevelName = i + 1

                strfinalAta = strfinalAta & strfinalB2B
            End If


        Next
        Return strfinalAta

    End Function

    ''' <summary>
    ''' Returns one "name":value, fragment for a CSV column, using the first control row whose
    ''' csvcolname matches; an empty string means the field is left out.
    ''' </summary>
    Public Function getJsonValuePairAta(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal GSTIN As String) As String


        Dim retdr1() As DataRow = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")

        Dim retst As String = ""

        If retdr1.Count() > 0 Then

            Select Case retdr1(0)("method")
                Case "A"

                    Dim val As String = ConvertToString(DtCSV(Csvcolname)).Trim()

                    ' A blank value in a String column ends the program; the message names the row
                    ' by seqno, or reports the missing place of supply instead.
                    If val = "" And (retdr1(0)("datatype1").ToString.Trim = "String") Then
                        If (IsDBNull(DtCSV("OriginalPlaceOfSupply"))) Then
                            MsgBox("In Csv ATA file,Original Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                            End

                        Else


                            MsgBox("Incomplete/Invalid values in Csv ATA file for Original Place Of Supply : " & DtCSV("OriginalPlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                            End

                        End If

                    End If
                    Select Case Csvcolname

                        Case "OriginalPlaceOfSupply"
                            ' The place of supply goes through StartLetter with length 2, the same
                            ' call used on both sides of the GstPos comparison.
                            val = StartLetter(val, 2, "ATA")

                    End Select
                    Select Case LCase(retdr1(0)("datatype1").ToString.Trim)


                        Case "string"

                            retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(val) & ","
                        ' Int values are written unquoted, and a blank becomes 0.
                        Case "int"

                            If Not String.IsNullOrEmpty(val) Then
                                retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & val & ","
                            Else
                                retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":0,"
                            End If

                        ' Any other data type produces no field.
                        Case Else

                    End Select


                Case "C"
                    If Csvcolname = "ApplicablePercentofTaxRate" Then
                        If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) = False Then
                            ' Only 65, 0 or blank are accepted, and anything else ends the
                            ' program. 65 is written as 0.65, while 0 or blank writes nothing.
                            If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then

                                If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                    Dim setvlue1 As Decimal
                                    setvlue1 = 0.0
                                    setvlue1 = 0.65
                                    retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & setvlue1 & ","

                                End If
                            Else
                                If (IsDBNull(DtCSV("OriginalPlaceOfSupply"))) Then
                                    MsgBox("In Csv ATA file,Original Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv ATA file for Original Place Of Supply : " & DtCSV("OriginalPlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")

                                    End
                                End If

                            End If

                        End If

                    End If

                    ' Every C column, including ApplicablePercentofTaxRate, continues here. That
                    ' column falls into the tax branch below, where retst keeps the 0.65 field
                    ' unless its jsonfieldname is camt, samt or iamt.
                    Dim POS As String = ConvertToString(DtCSV("OriginalPlaceOfSupply"))

                    If Csvcolname = "GstPos" Then
                        Dim cpos As String = StartLetter(POS, 2, "ATA")
                        Dim GST As String = StartLetter(GSTIN, 2, "ATA")
                        Dim GSTPos As String = ""
                        ' Matching StartLetter results for the place of supply and the GSTIN mark
                        ' the supply as intra-state.
                        If cpos = GST Then
                            GSTPos = "INTRA"
                        Else
                            GSTPos = "INTER"
                        End If

                        retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(GSTPos) & ","
                    ElseIf Csvcolname = "MonthYear" Then


                        Dim OriginalMonth As String = ConvertToString(DtCSV("OriginalMonth"))

                        ' Only the month of the parsed date is used; the day 1 and year 1990 just
                        ' surround the month text.
                        Dim month1 As String = DateTime.Parse("1" & OriginalMonth & "1990").Month.ToString()

                        ' Single-digit months are padded, so month 4 becomes "04", and the field
                        ' is that followed by what StartLetter returns for FinancialYear with 4,
                        ' plus one for January to March, which lie in the second year.
                        If month1.Length = 1 Then
                            month1 = "0" & month1 & ""

                        End If

                        Dim Financialyear As String = ConvertToString(DtCSV("FinancialYear"))

                        Dim yearend As String = StartLetter(Financialyear, 4, "ATA")
                        If CInt(month1) < 4 Then yearend = CStr(CInt(yearend) + 1)


                        Dim monthYR As String = month1 & yearend & ""


                        retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(monthYR) & ","

                    Else

                        Dim POS1 As String = StartLetter(POS, 2, "ATA")

                        Dim GST As String = StartLetter(GSTIN, 2, "ATA")

                        ' A blank rate or gross advance counts as zero, which gives a zero tax.
                        Dim rate As Decimal = 0.0
                        If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                            rate = DtCSV("Rate")

                        Else
                            rate = 0.0
                        End If
                        Dim GrossAdvanceReceived As Decimal = 0.0
                        If ConvertToString(DtCSV("GrossAdvanceReceived")).Trim() <> "" Then
                            GrossAdvanceReceived = DtCSV("GrossAdvanceReceived")

                        Else
                            GrossAdvanceReceived = 0.0
                        End If

                        ' Intra-state: the rate is split between central and state tax, hence
                        ' division by 200. Rate 18 on 10000 gives 900 each, or 585 with the 65
                        ' percent option.
                        If POS1 = GST Then


                            Dim Camt As Decimal = 0.0
                            If (IsDBNull(DtCSV("ApplicablePercentofTaxRate"))) Then
                                ' Math.Round rounds a half to even, so rate 5 on 333 gives 8.325,
                                ' which becomes 8.32.
                                Camt = Math.Round(((rate * GrossAdvanceReceived) / 200), 2)

                            Else
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    Camt = Math.Round(((rate * GrossAdvanceReceived) / 200), 2)

                                Else
                                    Camt = Math.Round(((rate * GrossAdvanceReceived) / 200) * (0.65), 2)
                                End If

                            End If


                            ' The same amount is written for camt and samt; any other
                            ' jsonfieldname writes nothing in this branch.
                            Select Case retdr1(0)("jsonfieldname")
                                Case "camt"
                                    retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & Camt & ","
                                Case "samt"
                                    retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & Camt & ","
                            End Select

                        Else
                            ' Inter-state: the full rate goes to integrated tax, so rate 18 on
                            ' 10000 gives 1800, or 1170 with the 65 percent option.
                            Dim iamt As Decimal = 0.0
                            If (IsDBNull(DtCSV("ApplicablePercentofTaxRate"))) Then
                                iamt = Math.Round((((rate * GrossAdvanceReceived) / 100)), 2)

                            Else
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    iamt = Math.Round((((rate * GrossAdvanceReceived) / 100)), 2)

                                Else
                                    iamt = Math.Round(((rate * GrossAdvanceReceived) / 100) * (0.65), 2)
                                End If

                            End If

                            ' Only the iamt field is written here, so camt and samt are left out
                            ' for inter-state rows.
                            If retdr1(0)("jsonfieldname") = "iamt" Then
                                retst = AddDoubleQuotesTostr(retdr1(0)("jsonfieldname")) & ":" & iamt & ","
                            End If

                        End If


                    End If

                Case Else

            End Select


        End If

        Return retst

    End Function
#End Region


End Class
