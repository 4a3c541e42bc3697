' Builds the cdnur, cdnura and txpd sections of a filing JSON by joining strings from DataTables
' of spreadsheet rows. Each generator filters the control table DtJSONControl down to its own
' file's rows, renames and numbers the data columns, and groups the data rows by one column. It
' then hands each group to a recursive Process routine. That routine walks the control rows in
' order, asks a value-pair function for each field, and opens nested arrays or objects at rows
' marked levelfield. All text is appended to the class-level buffers strfinalCdnur or
' strfinalTxpd, and input that fails validation shows a message box and ends the program.
Imports VB = Microsoft.VisualBasic
Partial Public Class JSONClass

    '----------------------------------------------- CDNUR JSON FILE ----------------------------------------------
    Public Function CdnurJSONGenerator(ByVal dtCdnur As DataTable) As String

        ' The order of these control rows decides the order of fields written by
        ' ProcessDtCSVJSONCdnur.
        Dim DtjsonStruc As DataTable = DtJSONControl.Select("CSVfilename='cdnur'").CopyToDataTable()
        dtCdnur = SetColHeadings(dtCdnur, DtjsonStruc)
        dtCdnur = AddSequenceNoColomnDt(dtCdnur)

        Dim CdnurSectionData As String = ""

        ' An empty table yields an empty string, not an empty cdnur array.
        If dtCdnur.Rows.Count > 0 Then

            CdnurSectionData = AddDoubleQuotesTostr("cdnur") & ":["

            ' One JSON object is written per distinct voucher number, and all rows sharing that
            ' number become its items.
            Dim listCDurDocno As List(Of String) = GetUniquevaluelist(dtCdnur, "NoteRefundVoucherNumber", "CDNUR")

            Dim strdataCdnur As String = ""
            For index = 0 To listCDurDocno.Count - 1


                ' Single quotes are doubled so a voucher number containing an apostrophe stays a
                ' valid DataTable.Select literal.
                Dim rowscdnurDocno As DataRow() = dtCdnur.Select("NoteRefundVoucherNumber ='" & VB.Replace(listCDurDocno(index), "'", "''") & "'")
                ' The return value is the whole shared buffer, so after the last pass strdataCdnur
                ' holds every voucher object, each ending in a comma; strfinalCdnur is not cleared
                ' in this generator, so text left from an earlier call is included.
                strdataCdnur = ProcessDtCSVJSONCdnur(listCDurDocno(index), DtjsonStruc, rowscdnurDocno, 0, 0, "NoteRefundVoucherNumber", "CDNUR")

            Next

            ' Drops the comma after the last voucher object so the array closes cleanly.
            If strdataCdnur.Length > 0 Then
                strdataCdnur = strdataCdnur.Remove(strdataCdnur.Length - 1)
            End If

            CdnurSectionData = CdnurSectionData & strdataCdnur & "]"
        End If
        Return CdnurSectionData
    End Function

    ''' <summary>
    ''' Walks control rows from startIndex, appending to strfinalCdnur. ctin is the group's value in
    ''' column firstsortvalue, dtB2Bcsv holds that group's rows, and dtB2Bcsv1 picks which of them
    ''' fills plain fields. The top call passes 0 and 0, so group-level fields come from the group's
    ''' first row.
    ''' </summary>
    Public Function ProcessDtCSVJSONCdnur(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv() As DataRow, ByVal startIndex As Integer,
                                             ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal CsvFileName As String) As String

        ' Index of the control row just after an array-opening levelfield; -1 means none seen in
        ' this call, so a recursive call never re-enters the array branch on its own start row.
        Dim ArrayY As Integer = -1

        For y As Integer = startIndex To dtjsoncsv.Rows.Count - 1

            If Not LCase(dtjsoncsv.Rows(y)("csvcolname")) = "levelfield" Then
                Dim key As String = dtjsoncsv.Rows(y)("CSVcolName")
                Dim strjsonvaluepair As String = ""

                Dim Dtb2bcsv2 As New DataTable
                ' Copied so the group's rows can be filtered again with Select in the array
                ' branch.
                Dtb2bcsv2 = dtB2Bcsv.CopyToDataTable()

                ' At the first row inside an array, the (Incremental field) row expands into one
                ' object per group row. Each recursive call starts at this same control row and
                ' reads data row i, so the remaining fields repeat for every item.
                If y = ArrayY Then
                    If key = "(Incremental field)" Then
                        Dim Rowsstring() As DataRow = Dtb2bcsv2.Select(firstsortvalue & "='" & VB.Replace(ctin, "'", "''") & "'")
                        For i As Integer = 0 To Rowsstring.Length - 1
                            strfinalCdnur = strfinalCdnur & "{"
                            ProcessDtCSVJSONCdnur(ctin, dtjsoncsv, Rowsstring, y, i, firstsortvalue, CsvFileName)
                            ' Closes both the itm_det object and the item object; the comma after
                            ' the last item is removed below.
                            strfinalCdnur = strfinalCdnur & "}},"
                        Next
                        strfinalCdnur = strfinalCdnur.Remove(strfinalCdnur.Length - 1)
                        ' With two rows the buffer gains {...}},{...}} and then ]}, which closes
                        ' the array and the voucher object opened at control row 0.
                        strfinalCdnur = strfinalCdnur & "]},"
                        ' Skips the remaining control rows, because the recursive calls already
                        ' wrote them for every item.
                        y = dtjsoncsv.Rows.Count - 1
                    End If
                ElseIf y = dtjsoncsv.Rows.Count - 1 Then
                    ' The last field drops its trailing comma because the caller supplies the
                    ' closing brackets; this relies on every value pair ending in a comma.
                    strjsonvaluepair = getJsonValuePairCdnur(key, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                    strjsonvaluepair = strjsonvaluepair.Remove(strjsonvaluepair.Length - 1)
                ElseIf y = 0 Then
                    ' Control row 0 opens the group's object.
                    strjsonvaluepair = "{" & getJsonValuePairCdnur(key, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                Else
                    strjsonvaluepair = getJsonValuePairCdnur(key, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                End If
                strfinalCdnur = strfinalCdnur & strjsonvaluepair
            Else
                Dim jsonfieldname As String = ""
                jsonfieldname = dtjsoncsv.Rows(y)("jsonfieldname")
                ' itm_det opens a single nested object and leaves ArrayY unset. Any other
                ' levelfield opens an array whose first inner row triggers per-item expansion.
                If jsonfieldname = "itm_det" Then
                    jsonfieldname = AddDoubleQuotesTostr(jsonfieldname) & ":{"
                Else
                    jsonfieldname = AddDoubleQuotesTostr(jsonfieldname) & ":["
                    ArrayY = y + 1
                End If
                strfinalCdnur = strfinalCdnur & jsonfieldname
            End If
        Next
        Return strfinalCdnur
    End Function

    '----------------------------------------------- CDNURA JSON FILE ----------------------------------------------
    Public Function CdnuraJSONGenerator(ByVal dtCdnura As DataTable) As String

        ' Same flow as CdnurJSONGenerator, but grouped by the original voucher number and passed
        ' CDURA as the file tag.
        Dim DtjsonStruc As DataTable = DtJSONControl.Select("CSVfilename='cdnura'").CopyToDataTable()
        dtCdnura = SetColHeadings(dtCdnura, DtjsonStruc)
        dtCdnura = AddSequenceNoColomnDt(dtCdnura)

        Dim CdnurSectionData As String = ""

        If dtCdnura.Rows.Count > 0 Then

            CdnurSectionData = AddDoubleQuotesTostr("cdnura") & ":["

            Dim listCDurDocno As List(Of String) = GetUniquevaluelist(dtCdnura, "OriginalNoteRefundVoucherNumber", "CDURA")

            Dim strdataCdnur As String = ""
            ' Clears the shared buffer so the section holds only this run's vouchers.
            strfinalCdnur = ""
            For index = 0 To listCDurDocno.Count - 1


                Dim rowscdnurDocno As DataRow() = dtCdnura.Select("OriginalNoteRefundVoucherNumber ='" & VB.Replace(listCDurDocno(index), "'", "''") & "'")
                strdataCdnur = ProcessDtCSVJSONCdnur(listCDurDocno(index), DtjsonStruc, rowscdnurDocno, 0, 0, "OriginalNoteRefundVoucherNumber", "CDURA")

            Next

            If strdataCdnur.Length > 0 Then
                strdataCdnur = strdataCdnur.Remove(strdataCdnur.Length - 1)
            End If

            CdnurSectionData = CdnurSectionData & strdataCdnur & "]"
        End If
        Return CdnurSectionData
    End Function

    '------------------------------------- TXPD JSON SECTION ----------------------------
    Public Function getJsonValuePairtxpd(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal GSTIN As String) As String
        Dim strJsonValuePair As String = ""

        Dim DrStrucRow() As DataRow = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        If DrStrucRow.Count > 0 Then

            ' Method A copies the cell value; method C derives it.
            Select Case DrStrucRow(0)("method")
                Case "A"
                    Dim Csvvalue As String = ConvertToString(DtCSV(Csvcolname)).Trim

                    ' A blank value in a String field ends the program after a message that names
                    ' the row by its seqno.
                    If Csvvalue = "" And DrStrucRow(0)("datatype1").ToString.Trim = "String" Then
                        If IsDBNull(DtCSV("PlaceOfSupply")) Then
                            MsgBox("In Csv ATADJ file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                            End
                        Else
                            MsgBox("Incomplete/Invalid values in Csv ATADJ file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                            End
                        End If
                    End If

                    Select Case Csvcolname
                        Case "PlaceOfSupply"
                            Csvvalue = StartLetter(Csvvalue, 2, "ATADJ")

                    End Select

                    Select Case VB.LCase(DrStrucRow(0)("datatype1").ToString.Trim)
                        Case "string"
                            strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(Csvvalue) & ","
                        ' Int fields are written unquoted, and a blank becomes 0; datatypes other
                        ' than string and int write nothing.
                        Case "int"
                            If Not String.IsNullOrEmpty(Csvvalue) Then
                                strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & Csvvalue & ","
                            Else
                                strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & 0 & ","
                            End If

                    End Select
                Case "C"

                    If Csvcolname = "ApplicablePercentofTaxRate" Then

                        If Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then

                            ' Only 65, 0 or blank are accepted. 65 is written as 0.65, 0 or blank
                            ' writes nothing, and any other value ends the program. A null cell
                            ' skips this check and writes nothing here.
                            If DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                    Dim ApplicableRate As Decimal
                                    ApplicableRate = New Decimal
                                    ApplicableRate = 65 / 100
                                    strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & ApplicableRate & ","
                                End If

                            Else
                                If IsDBNull(DtCSV("PlaceOfSupply")) Then
                                    MsgBox("In Csv ATADJ file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv ATADJ file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If
                            End If
                        End If
                    End If

                    ' Both codes pass through StartLetter with 2; equal results mean an
                    ' intra-state supply.
                    Dim POS As String = ConvertToString(DtCSV("PlaceOfSupply"))

                    Dim Invstatecode As String = StartLetter(POS, 2, "ATADJ")
                    Dim Portalgstin As String = StartLetter(GSTIN, 2, "ATADJ")

                    Select Case Csvcolname
                        Case "GstPos"
                            Dim GstPos As String = ""
                            If Invstatecode = Portalgstin Then
                                GstPos = "INTRA"
                            Else
                                GstPos = "INTER"
                            End If
                            strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(GstPos) & ","

                        Case Else
                            Dim Rate As Decimal
                            Dim GrossAdvanceAdjusted As Decimal
                            ' A null Rate or GrossAdvanceAdjusted counts as 0, which gives zero
                            ' tax.
                            If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                                Rate = DtCSV("Rate")
                            Else
                                Rate = 0
                            End If
                            If ConvertToString(DtCSV("GrossAdvanceAdjusted")).Trim() <> "" Then
                                GrossAdvanceAdjusted = DtCSV("GrossAdvanceAdjusted")
                            Else
                                GrossAdvanceAdjusted = 0
                            End If
                            ' Intra-state tax is split equally between camt and samt. Rate 18 and
                            ' GrossAdvanceAdjusted 1000 give 18*1000/200 = 90 each, or 90*0.65 =
                            ' 58.5 when the applicable percentage is 65.
                            If Invstatecode = Portalgstin Then
                                Dim StateTax As Decimal
                                If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                    StateTax = Math.Round(((Rate * GrossAdvanceAdjusted) / 200), 2)
                                ElseIf DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    StateTax = Math.Round(((Rate * GrossAdvanceAdjusted) / 200), 2)
                                Else
                                    StateTax = Math.Round((((Rate * GrossAdvanceAdjusted) / 200) * 0.65), 2)
                                End If
                                Select Case DrStrucRow(0)("jsonfieldname")
                                    Case "camt"
                                        ' The camt row also writes iamt as 0, so the item still
                                        ' carries all three amounts; the iamt row writes nothing
                                        ' for intra-state items.
                                        strJsonValuePair = AddDoubleQuotesTostr("iamt") & ":0," & AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & StateTax & ","

                                    Case "samt"
                                        strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & StateTax & ","


                                End Select
                            Else
                                ' Inter-state tax goes wholly to iamt: the same inputs give
                                ' 18*1000/100 = 180, or 117 at 65 percent.
                                Dim IntraTax As Decimal
                                If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                    IntraTax = Math.Round(((Rate * GrossAdvanceAdjusted) / 100), 2)
                                ElseIf DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "" Then
                                    IntraTax = Math.Round(((Rate * GrossAdvanceAdjusted) / 100), 2)
                                Else
                                    IntraTax = Math.Round((((Rate * GrossAdvanceAdjusted) / 100) * 0.65), 2)
                                End If
                                ' Only the iamt row writes here, adding camt and samt as 0; the
                                ' camt and samt rows write nothing for inter-state items.
                                If DrStrucRow(0)("jsonfieldname") = "iamt" Then
                                    strJsonValuePair = AddDoubleQuotesTostr(DrStrucRow(0)("jsonfieldname")) & ":" & IntraTax & "," & AddDoubleQuotesTostr("camt") & ":0," & AddDoubleQuotesTostr("samt") & ":0,"
                                End If

                            End If

                    End Select

            End Select
        End If

        Return strJsonValuePair

    End Function


    ''' <summary>
    ''' Groups advance-adjustment rows by place of supply, one JSON object per place with its rows
    ''' as an array of items. GSTIN is passed down so each place can be classed as intra- or
    ''' inter-state.
    ''' </summary>
    Public Function TxpdJSONGenerator(ByVal dttxpd As DataTable, ByVal GSTIN As String) As String

        Dim DtjsonStruc As DataTable = DtJSONControl.Select("CSVfilename='txpd'").CopyToDataTable()

        dttxpd = SetColHeadings(dttxpd, DtjsonStruc)
        dttxpd = AddSequenceNoColomnDt(dttxpd)

        Dim Txpdsectiondata As String = ""

        If dttxpd.Rows.Count > 0 Then

            Txpdsectiondata = AddDoubleQuotesTostr("txpd") & ":["

            Dim listPOS As List(Of String) = GetUniquevaluelist(dttxpd, "PlaceOfSupply", "ATADJ")

            Dim strdata As String = ""

            For index = 0 To listPOS.Count - 1

                ' Every distinct place of supply is checked before its rows are written, and an
                ' invalid one ends the program.
                If validatePOS(listPOS(index)) = False Then
                    MsgBox("In Csv ATADJ file, Place Of Supply :""" & listPOS(index) & """ is invalid.Please check file again.")
                    End
                End If


                Dim rowsinvoicedocno As DataRow() = dttxpd.Select("PlaceOfSupply ='" & VB.Replace(listPOS(index), "'", "''") & "'")

                ' As in the cdnur section, the return is the whole strfinalTxpd buffer, which this
                ' generator does not clear.
                strdata = ProcessDtCSVJSONTxpd(listPOS(index), DtjsonStruc, rowsinvoicedocno, 0, 0, "PlaceOfSupply", GSTIN)


            Next

            ' Drops the comma after the last place-of-supply object.
            If strdata.Length > 0 Then
                strdata = strdata.Remove(strdata.Length - 1)
            End If

            Txpdsectiondata = Txpdsectiondata & strdata & "]"
        End If
        Return Txpdsectiondata
    End Function

    ''' <summary>
    ''' Same walk as ProcessDtCSVJSONCdnur, appending to strfinalTxpd, except that every levelfield
    ''' opens an array and the row after it always expands, whatever its column name.
    ''' </summary>
    Public Function ProcessDtCSVJSONTxpd(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv() As DataRow, ByVal startIndex As Integer,
                                             ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal GSTIN As String) As String

        Dim ArrayY As Integer = -1

        For y As Integer = startIndex To dtjsoncsv.Rows.Count - 1

            If Not LCase(dtjsoncsv.Rows(y)("csvcolname")) = "levelfield" Then
                Dim key As String = dtjsoncsv.Rows(y)("CSVcolName")
                Dim strjsonvaluepair As String = ""

                Dim Dtb2bcsv2 As New DataTable
                Dtb2bcsv2 = dtB2Bcsv.CopyToDataTable()

                If y = ArrayY Then


                    Dim Rowsstring() As DataRow = Dtb2bcsv2.Select(firstsortvalue & "='" & VB.Replace(ctin, "'", "''") & "'")
                    For i As Integer = 0 To Rowsstring.Length - 1
                        strfinalTxpd = strfinalTxpd & "{"
                        ProcessDtCSVJSONTxpd(ctin, dtjsoncsv, Rowsstring, y, i, firstsortvalue, GSTIN)
                        ' Each item closes with a single brace because there is no nested itm_det
                        ' object.
                        strfinalTxpd = strfinalTxpd & "},"
                    Next
                    strfinalTxpd = strfinalTxpd.Remove(strfinalTxpd.Length - 1)
                    ' Closes the array and the place-of-supply object opened at control row 0.
                    strfinalTxpd = strfinalTxpd & "]},"
                    y = dtjsoncsv.Rows.Count - 1

                ElseIf y = dtjsoncsv.Rows.Count - 1 Then
                    strjsonvaluepair = getJsonValuePairtxpd(key, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                    ' The last field drops its trailing comma; this assumes getJsonValuePairtxpd
                    ' returned a non-empty pair for it.
                    strjsonvaluepair = strjsonvaluepair.Remove(strjsonvaluepair.Length - 1)
                ElseIf y = 0 Then
                    strjsonvaluepair = "{" & getJsonValuePairtxpd(key, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                Else
                    strjsonvaluepair = getJsonValuePairtxpd(key, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                End If
                strfinalTxpd = strfinalTxpd & strjsonvaluepair
            Else
                Dim jsonfieldname As String = ""
                jsonfieldname = dtjsoncsv.Rows(y)("jsonfieldname")

                jsonfieldname = AddDoubleQuotesTostr(jsonfieldname) & ":["
                ArrayY = y + 1

                strfinalTxpd = strfinalTxpd & jsonfieldname
            End If
        Next
        Return strfinalTxpd
    End Function

End Class
