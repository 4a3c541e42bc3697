' Builds the exp, expa and b2cs JSON sections as text from spreadsheet tables. Control rows in
' DtJSONControl map each spreadsheet column to a JSON key, a method and a data type. Each
' generator filters the control table by file name, passes the data table through SetColHeadings
' and AddSequenceNoColomnDt, then hands groups or single rows to a recursive or a flat processor.
' The processors append to the shared strfinalExp or strfinalB2cs strings and return the whole
' accumulated text, so callers keep only the last return value and trim its final comma before
' closing the array. B2CS values are checked on the way, and a bad row shows a message box and
' ends the program with End.
Imports System.IO

Partial Public Class JSONClass

#Region "JSONEXPGenerator"

#Region "ExpCSV2Json"
    ''' <summary>
    ''' Returns an "exp":[...] fragment with one entry per distinct ExportType, or an empty string
    ''' when the table has no rows.
    ''' </summary>
    Public Function ExpJSONGenerator(ByVal dtB2B As DataTable) As String
        ' CopyToDataTable throws when no control row has CSVfilename exp, so those rows must
        ' exist.
        Dim DtJsonExp As DataTable = DtJSONControl.Select("CSVfilename='exp'").CopyToDataTable
        dtB2B = SetColHeadings(dtB2B, DtJsonExp)
        dtB2B = AddSequenceNoColomnDt(dtB2B)

        Dim ctin As New List(Of String)
        Dim strfinal As String = "", strtoberemoved As String
        If dtB2B.Rows.Count > 0 Then
            strfinal = AddDoubleQuotesTostr("exp") & ":" & "["
            ' Distinct ExportType values become the outer groups.
            ctin = GetUniquevaluelist(dtB2B, "ExportType", "EXP")
            strtoberemoved = ""
            For i = 0 To ctin.Count - 1
                Dim dr() As DataRow = dtB2B.Select("ExportType ='" & ctin(i) & "'")
                ' Only the last return is kept, because each call returns the whole shared
                ' accumulator, earlier groups included.
                strtoberemoved = ProcessDtCSVJSONExp(ctin(i), DtJsonExp, dr, 0, 0, "ExportType", "InvoiceNumber", "EXP")
            Next
            ' Drops the comma that follows the last group before the array is closed.
            If strtoberemoved.Length > 0 Then
                strtoberemoved = strtoberemoved.Remove(strtoberemoved.Length - 1)
            End If
            strfinal = strfinal & strtoberemoved & "]"
        End If
        Return strfinal
    End Function

#End Region

#Region "JSON for Exp "
    ''' <summary>
    ''' Walks the control rows from startIndex and writes JSON for the rows in dtB2Bcsv, recursing
    ''' into nested arrays. A levelfield control row writes its key and opens an object (itm_det) or
    ''' an array (any other name); for an array, the next control row is the grouping column. At
    ''' that row the data rows are split by value, and each part is handed back to this method from
    ''' the same index. The loop then ends, because the recursion has written the remaining columns.
    ''' Plain rows write a key/value pair from row dtB2Bcsv1 through getJsonValuePairexp.
    ''' </summary>
    Public Function ProcessDtCSVJSONExp(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv() As DataRow, ByVal startIndex As Integer, ByVal dtB2Bcsv1 As Integer, firstsortvalue As String, secondsortvalue As String, ByVal CsvFileName As String) As String
        ' -1 means no array is open; it is fresh in every call, so a recursive call that starts at
        ' the grouping row emits that row as a plain pair instead of grouping again.
        Dim jsonfieldnoRow As Integer = -1
        For i As Integer = startIndex To dtjsoncsv.Rows.Count - 1

            If Not (LCase(dtjsoncsv.Rows(i).Item("csvcolname")) = "levelfield") Then
                Dim csvcolname As String = dtjsoncsv.Rows(i).Item("CSVcolName")
                Dim strstring As String = ""
                Dim dtCSV As System.Data.DataTable = New DataTable
                ' CopyToDataTable throws on an empty array, so every group passed in needs at
                ' least one row.
                dtCSV = dtB2Bcsv.CopyToDataTable
                If i = jsonfieldnoRow Then
                    Dim ctinlist As List(Of String) = getUniquevalueforvaluelist(ctin, dtB2Bcsv, firstsortvalue, secondsortvalue, CsvFileName)
                    ' At a TaxableValue grouping row, every matching data row becomes its own
                    ' object, and each recursion reads its values from row j of dr2.
                    If csvcolname = "TaxableValue" Then
                        ' Picks the rows whose second sort column equals ctin, the value of the
                        ' enclosing group.
                        Dim dr2() As DataRow = dtCSV.Select(secondsortvalue & "='" & ctin & "'")
                        For j As Integer = 0 To dr2.Length - 1
                            strfinalExp = strfinalExp & "{"
                            ProcessDtCSVJSONExp(ctin, dtjsoncsv, dr2, i, j, firstsortvalue, secondsortvalue, CsvFileName)
                            strfinalExp = strfinalExp & "},"
                        Next
                        ' Removes the comma after the last item object; the closing brackets come
                        ' from the enclosing call.
                        strfinalExp = strfinalExp.Remove(strfinalExp.Length - 1)
                        ' Setting i to the last index ends the For loop at Next, since the
                        ' recursive calls have already written every remaining control row.
                        i = dtjsoncsv.Rows.Count - 1
                    Else
                        ' For any other grouping column, each distinct value opens an object
                        ' filled by a recursive call on the rows holding that value; "]}," then
                        ' closes the array that the recursion opened for its nested level, along
                        ' with the object.
                        For j As Integer = 0 To ctinlist.Count - 1
                            strfinalExp = strfinalExp & "{"

                            Dim dr2() As DataRow = dtCSV.Select(csvcolname & "='" & ctinlist(j) & "'")
                            ProcessDtCSVJSONExp(ctinlist(j), dtjsoncsv, dr2, i, 0, firstsortvalue, secondsortvalue, CsvFileName)
                            strfinalExp = strfinalExp & "]},"
                        Next
                        strfinalExp = strfinalExp.Remove(strfinalExp.Length - 1)
                        ' Closes the array opened by the levelfield row and the object opened with
                        ' "{" at control row 0; the caller strips the trailing comma.
                        strfinalExp = strfinalExp & "]},"
                        i = dtjsoncsv.Rows.Count - 1
                    End If

                ElseIf i = dtjsoncsv.Rows.Count - 1 Then
                    ' The last control row drops the trailing comma from its pair, since that pair
                    ' ends an object.
                    strstring = getJsonValuePairexp(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                    strstring = strstring.Remove(strstring.Length - 1)
                ElseIf i = 0 Then
                    ' Control row 0 opens the group object before its first pair.
                    strstring = "{" & getJsonValuePairexp(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                Else
                    strstring = getJsonValuePairexp(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), CsvFileName)
                End If
                strfinalExp = strfinalExp & strstring
            Else

                Dim jsonfieldname As String = ""
                jsonfieldname = dtjsoncsv.Rows(i).Item("jsonfieldname")
                ' itm_det opens an object without marking a grouping row, so the columns after it
                ' are written as flat pairs inside it.
                If jsonfieldname = "itm_det" Then
                    jsonfieldname = AddDoubleQuotesTostr(jsonfieldname) & ":" & "{"
                Else
                    jsonfieldname = AddDoubleQuotesTostr(jsonfieldname) & ":" & "["
                    ' Marks the next control row as the column to group by; for example, a
                    ' levelfield at index 3 writes "name":[ and makes index 4 the grouping row.
                    jsonfieldnoRow = i + 1
                End If

                strfinalExp = strfinalExp & jsonfieldname
            End If
        Next

        ' Returns the entire accumulator, not just this call's output; recursive callers ignore
        ' it.
        Return strfinalExp
    End Function
#End Region

#End Region

#Region "JSONEXPAGenerator"
    ''' <summary>
    ''' Same flow as ExpJSONGenerator for the expa control rows, grouping the second level by
    ''' OriginalInvoiceNumber and starting from a cleared accumulator.
    ''' </summary>
    Public Function ExpaJSONGenerator(ByVal dtexpa As DataTable) As String
        Dim DtJsonExp As DataTable = DtJSONControl.Select("CSVfilename='expa'").CopyToDataTable
        dtexpa = SetColHeadings(dtexpa, DtJsonExp)
        dtexpa = AddSequenceNoColomnDt(dtexpa)

        Dim ctin As New List(Of String)
        Dim strfinal As String = "", strtoberemoved As String
        If dtexpa.Rows.Count > 0 Then
            strfinal = AddDoubleQuotesTostr("expa") & ":" & "["
            ctin = GetUniquevaluelist(dtexpa, "ExportType", "EXPA")
            strtoberemoved = ""
            strfinalExp = ""
            For i = 0 To ctin.Count - 1
                Dim dr() As DataRow = dtexpa.Select("ExportType ='" & ctin(i) & "'")
                strtoberemoved = ProcessDtCSVJSONExp(ctin(i), DtJsonExp, dr, 0, 0, "ExportType", "OriginalInvoiceNumber", "EXPA")
            Next
            If strtoberemoved.Length > 0 Then
                strtoberemoved = strtoberemoved.Remove(strtoberemoved.Length - 1)
            End If
            strfinal = strfinal & strtoberemoved & "]"
        End If
        Return strfinal
    End Function
#End Region

#Region "JSONB2CSGenerator"
    ''' <summary>
    ''' Builds one "key":value, text for column Csvcolname of a B2CS row, always ending in a comma,
    ''' or an empty string when no control row or branch matches. Method A copies the cell; method C
    ''' derives a value from several cells and the seller GSTIN.
    ''' </summary>
    Public Function getJsonValuePairB2cs(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal GSTIN As String) As String
        Dim dr() As DataRow = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim jsonStruc As String = ""
        Dim tempval As String = ""
        If dr.Count > 0 Then
            Select Case dr(0).Item("method")
                Case "A"

                    tempval = ConvertToString(DtCSV(Csvcolname)).Trim


                    ' An empty text field ends the program when PlaceOfSupply is null or when
                    ' ecomm holds a value; otherwise the empty string is written.
                    If tempval = "" And (dr(0).Item("datatype1").ToString.Trim = "String") Then
                        If IsDBNull(DtCSV("PlaceOfSupply")) Then
                            ' End stops the whole process right after the message, so no JSON is
                            ' returned.
                            MsgBox("In Csv B2CS file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")

                            End
                        ElseIf Not (IsDBNull(DtCSV("ecomm"))) Then
                            MsgBox("Incomplete/Invalid values in Csv B2CS file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")

                            End
                        End If
                    End If

                    Select Case Csvcolname
                        Case "PlaceOfSupply"
                            ' The place of supply must pass validatePOS; a failure ends the
                            ' program, with a message that depends on whether the cell is null.
                            If Not validatePOS(tempval) Then
                                If IsDBNull(DtCSV("PlaceOfSupply")) Then
                                    MsgBox("In Csv B2CS file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")

                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv B2CS file for Place Of Supply : " & Chr(34) & tempval & Chr(34) & "  in Row No. " & DtCSV("seqno") & "")

                                    End
                                End If

                            End If
                            ' The value written is what StartLetter returns for the place of
                            ' supply.
                            tempval = StartLetter(tempval, 2, "B2CS")
                    End Select
                    Select Case LCase(dr(0).Item("datatype1").ToString.Trim)
                        Case "string"
                            jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & AddDoubleQuotesTostr(tempval) & ","
                        Case "int"
                            If Not String.IsNullOrEmpty(tempval) Then
                                jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & tempval & ","
                            Else
                                ' An empty int field is written as 0 rather than left blank; a
                                ' datatype1 other than string or int writes nothing.
                                jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & 0 & ","
                            End If
                    End Select
                Case ("C")
                    Dim tempstr As String
                    Select Case Csvcolname
                        Case "ApplicablePercentofTaxRate"
                            If Not (IsDBNull(DtCSV("ApplicablePercentofTaxRate"))) Then
                                ' Only 65, 0 or blank are accepted: 65 writes 0.65, while 0 and
                                ' blank write no key, and any other value ends the program.
                                If (DtCSV("ApplicablePercentofTaxRate") = "65" Or DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "") Then
                                    If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                        Dim dpercent As New Decimal
                                        dpercent = 0
                                        dpercent = 0.65D
                                        jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & dpercent & ","
                                    End If
                                Else
                                    If IsDBNull(DtCSV("PlaceOfSupply")) Then
                                        MsgBox("In Csv B2CS file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")

                                        End
                                    Else
                                        MsgBox("Incomplete/Invalid values in Csv B2CS file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")

                                        End
                                    End If

                                End If
                            End If
                    End Select
                    ' The place of supply is read for every method C column, including
                    ' ApplicablePercentofTaxRate, which then falls into Case Else below and keeps
                    ' its text unless its jsonfieldname is camt, samt or iamt.
                    tempstr = ConvertToString(DtCSV("PlaceOfSupply"))

                    Select Case Csvcolname
                        Case "GstPos"

                            Dim POS As String = StartLetter(tempstr, 2, "B2CS")
                            Dim gstinNo As String = StartLetter(GSTIN, 2, "B2CS")
                            Dim gstpos As String = ""
                            ' INTRA when StartLetter gives the same result for the place of supply
                            ' and the GSTIN, INTER otherwise.
                            If POS = gstinNo Then
                                gstpos = "INTRA"
                            Else
                                gstpos = "INTER"
                            End If
                            jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & AddDoubleQuotesTostr(gstpos) & ","
                        Case Else
                            Dim taxablehsncode1 As String = StartLetter(tempstr, 2, "B2CS")
                            Dim gstinCode As String = StartLetter(GSTIN, 2, "B2CS")
                            Dim dintCgst As Decimal = 0.0
                            ' A missing Rate or TaxableValue counts as 0, so the tax comes out as
                            ' 0.
                            If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                                dintCgst = CDec(DtCSV("Rate"))
                            Else
                                dintCgst = 0
                            End If
                            Dim dintTaxvalue As Decimal = 0.0
                            If ConvertToString(DtCSV("TaxableValue")).Trim() <> "" Then
                                dintTaxvalue = CDec(DtCSV("TaxableValue"))
                            Else
                                dintTaxvalue = 0
                            End If
                            ' Intra-state tax is split in half as rate × value / 200: rate 18 on
                            ' 1000 gives 90, or 58.5 after the 0.65 scaling. Math.Round rounds
                            ' halves to even, so rate 5 on 333 (8.325) becomes 8.32.
                            If taxablehsncode1 = gstinCode Then

                                Dim dintgstIntra As Decimal = 0.0

                                If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                    dintgstIntra = Math.Round((dintCgst * dintTaxvalue) / 200, 2)

                                Else

                                    If (DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "") Then
                                        dintgstIntra = Math.Round((dintCgst * dintTaxvalue) / 200, 2)

                                    Else
                                        ' Reached only when the cell is neither null, 0 nor blank;
                                        ' the tax is scaled by 0.65.
                                        dintgstIntra = Math.Round((dintCgst * dintTaxvalue) / 200 * 0.65, 2)
                                    End If
                                End If

                                ' Within one state, the camt row also writes iamt as 0 and the
                                ' samt row writes its own share, so a record gets all three keys
                                ' when control rows for camt and samt exist; an iamt row writes
                                ' nothing here.
                                Select Case dr(0).Item("jsonfieldname")
                                    Case "camt"
                                        jsonStruc = AddDoubleQuotesTostr("iamt") & ":" & 0 & "," & AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & dintgstIntra & ","
                                    Case "samt"
                                        jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & dintgstIntra & ","
                                End Select
                            Else
                                Dim dintIgst As Decimal = 0.0
                                If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                    ' Integrated tax uses the full rate: rate 18 on 1000 gives
                                    ' 180, or 117 with the 0.65 scaling.
                                    dintIgst = Math.Round((dintCgst * dintTaxvalue) / 100, 2)

                                Else
                                    If (DtCSV("ApplicablePercentofTaxRate") = "0" Or DtCSV("ApplicablePercentofTaxRate").trim = "") Then
                                        dintIgst = Math.Round((dintCgst * dintTaxvalue) / 100, 2)

                                    Else
                                        dintIgst = Math.Round((dintCgst * dintTaxvalue) / 100 * 0.65, 2)
                                    End If
                                End If

                                ' Only the iamt row writes output for an inter-state sale, adding
                                ' camt and samt as 0, so the camt and samt rows stay empty.
                                If dr(0).Item("jsonfieldname") = "iamt" Then
                                    jsonStruc = AddDoubleQuotesTostr(dr(0).Item("jsonfieldname")) & ":" & dintIgst & "," & AddDoubleQuotesTostr("camt") & ":" & 0 & "," & AddDoubleQuotesTostr("samt") & ":" & 0 & ","
                                End If

                            End If

                    End Select

            End Select
        End If
        Return jsonStruc
    End Function

    ''' <summary>
    ''' Returns a "b2cs":[...] fragment with one object per spreadsheet row, or an empty string when
    ''' the table is empty.
    ''' </summary>
    Public Function B2csJSONGenerator(ByVal dtB2cs As DataTable, ByVal GSTIN As String) As String
        Dim DtComerce As DataTable = DtJSONControl.Select("CSVfilename='b2cs'").CopyToDataTable
        dtB2cs = SetColHeadings(dtB2cs, DtComerce)
        dtB2cs = AddSequenceNoColomnDt(dtB2cs)

        Dim strfinal As String = "", strtoberemoved As String
        If dtB2cs.Rows.Count > 0 Then
            strfinal = AddDoubleQuotesTostr("b2cs") & ":" & "["
            strtoberemoved = ""


            For i = 0 To dtB2cs.Rows.Count - 1
                Dim dr As DataRow = dtB2cs.Rows(i)
                ' Each call returns the whole accumulator, so the last value holds every row's
                ' object.
                strtoberemoved = ProcessDtCSVJSONB2cs(DtComerce, dr, 0, GSTIN)
            Next
            ' Strips the comma after the last object.
            If strtoberemoved.Length > 0 Then
                strtoberemoved = strtoberemoved.Remove(strtoberemoved.Length - 1)
            End If
            strfinal = strfinal & strtoberemoved & "]"
        End If

        Return strfinal
    End Function

    ''' <summary>
    ''' Appends one JSON object for a single row by asking getJsonValuePairB2cs for each control row
    ''' from startIndex.
    ''' </summary>
    Public Function ProcessDtCSVJSONB2cs(ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow, ByVal startIndex As Integer, ByVal GSTIN As String) As String
        For i As Integer = startIndex To dtjsoncsv.Rows.Count - 1
            Dim csvcolname As String = dtjsoncsv.Rows(i).Item("CSVcolName")
            Dim strstring As String = ""

            ' The object is opened just before the GstPos pair, so pairs from control rows ahead
            ' of GstPos land outside the braces.
            If csvcolname = "GstPos" Then
                strstring = "{" & getJsonValuePairB2cs(csvcolname, dtjsoncsv, dtB2Bcsv, GSTIN)
            Else
                strstring = getJsonValuePairB2cs(csvcolname, dtjsoncsv, dtB2Bcsv, GSTIN)
            End If


            strfinalB2cs = strfinalB2cs & strstring
        Next
        ' Removes the comma that ends the last written pair, since every non-empty pair ends with
        ' one, then closes the object with a comma before the next one.
        strfinalB2cs = strfinalB2cs.Remove(strfinalB2cs.Length - 1)
        strfinalB2cs = strfinalB2cs & "},"
        Return strfinalB2cs
    End Function
#End Region

End Class
