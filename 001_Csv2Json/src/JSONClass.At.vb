' Builds the advance-tax "at" array of a JSON return from CSV rows, driven by a control table
' whose rows give, in order, each CSV column, its JSON key, its datatype and a method code.
' AtJSONGenerator groups the CSV rows by place of supply and calls ProcessDtCSVJSONAt for each
' group. ProcessDtCSVJSONAt walks the control rows and asks getJsonValuePairAt for each key/value
' fragment. Fragments are appended to the shared strfinalAt buffer, so the text accumulates across
' groups and recursive calls and is read back from that field. Any rejected value shows a message
' box and ends the program.
Partial Public Class JSONClass
    ''' <summary>
    ''' Returns one "key":value fragment with a trailing comma for the control row matching
    ''' Csvcolname, or an empty string when no row matches, the method is neither A nor C, or a C
    ''' case yields nothing. Method A copies the CSV value, while method C derives the
    ''' applicable-percent factor, INTRA/INTER, or the tax amounts.
    ''' </summary>
    Public Function getJsonValuePairAt(Csvcolname As String, DtjsonStruc As DataTable, DtCSV As DataRow, GSTIN As String) As String
        Dim DtJSONrow1 As DataRow() = DtjsonStruc.Select("csvcolname ='" + Csvcolname + "'")
        Dim jsonLine As String = ""
        If (DtJSONrow1.Count > 0) Then
            Dim strmethod As Object = DtJSONrow1(0)("method")
            Dim GSTINLocal As String
            Select Case strmethod
                Case "A"
                    GSTINLocal = Me.ConvertToString(DtCSV(Csvcolname)).Trim()
                    ' An empty value is fatal only for String fields; End stops the whole
                    ' application after the message, so no later row is processed.
                    If GSTINLocal = "" And DtJSONrow1(0)("datatype1").ToString().Trim() = "String" Then
                        If IsDBNull(DtCSV("PlaceOfSupply")) Then
                            MsgBox("In Csv AT file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                            End
                        Else
                            MsgBox("Incomplete/Invalid values in Csv AT file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & "  in Row No. " & DtCSV("seqno") & "")
                            End
                        End If
                    End If
                    Select Case (Csvcolname)
                        Case ("PlaceOfSupply")
                            GSTINLocal = StartLetter(GSTINLocal, 2, "AT")
                    End Select
                    Select Case LCase(DtJSONrow1(0)("datatype1").ToString().Trim())
                        Case "string"
                            jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(GSTINLocal) & ",")
                        Case "int"
                            ' An empty int value is written as 0 so the JSON stays valid.
                            If Not (String.IsNullOrEmpty(GSTINLocal)) Then
                                jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & GSTINLocal & ",")
                            Else
                                jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & 0 & ",")
                            End If

                    End Select
                Case "C"
                    ' Only 65, 0 or blank are accepted. 65 emits the factor 0.65; 0 or blank leaves
                    ' jsonLine empty so the key is omitted; anything else ends the program.
                    If Csvcolname = "ApplicablePercentofTaxRate" AndAlso Not IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                        If (DtCSV("ApplicablePercentofTaxRate") = "65" Or
                        DtCSV("ApplicablePercentofTaxRate") = "0" Or
                        DtCSV("ApplicablePercentofTaxRate").trim() = "") Then
                            If DtCSV("ApplicablePercentofTaxRate") = "65" Then
                                Dim newValue As Decimal
                                newValue = New Decimal
                                newValue = (65 / 100)
                                jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & newValue & ",")
                            End If
                        Else
                            If IsDBNull(DtCSV("PlaceOfSupply")) Then
                                MsgBox("In Csv AT file,Place Of Supply cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                End
                            Else
                                MsgBox("Incomplete/Invalid values in Csv AT file for Place Of Supply : " & DtCSV("PlaceOfSupply") & " and ColumnName : " & Csvcolname & "  in Row No. " & DtCSV("seqno") & "")
                                End
                            End If
                        End If
                    End If
                    Dim placeOfSupplyVal As String = Me.ConvertToString(DtCSV("PlaceOfSupply"))

                    ' The supply type is INTRA when StartLetter gives the same two-character
                    ' result for the place of supply and for GSTIN, otherwise INTER.
                    If Csvcolname = "GstPos" Then
                        Dim StrPosCsv = StartLetter(placeOfSupplyVal, 2, "AT")
                        Dim StrGSTIN As String = StartLetter(GSTIN, 2, "AT")
                        Dim strIntraInter As String = ""
                        If StrPosCsv = StrGSTIN Then strIntraInter = "INTRA" Else strIntraInter = "INTER"
                        jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(strIntraInter) & ",")
                    Else
                        ' Every other C column reaches this branch, ApplicablePercentofTaxRate
                        ' included; jsonLine is overwritten only for the iamt, camt and samt keys,
                        ' so the factor set above survives.
                        Dim StrPosCsv1 = StartLetter(placeOfSupplyVal, 2, "AT")
                        Dim StrGSTIN1 As String = StartLetter(GSTIN, 2, "AT")
                        Dim CGSTfinal As Decimal = 0
                        ' A null Rate or GrossAdvanceReceived counts as 0, giving zero tax.
                        If ConvertToString(DtCSV("Rate")).Trim() <> "" Then
                            CGSTfinal = DtCSV("Rate")
                        Else
                            CGSTfinal = 0
                        End If
                        Dim CheckGSTfinal As Decimal = 0
                        If ConvertToString(DtCSV("GrossAdvanceReceived")).Trim() <> "" Then
                            CheckGSTfinal = DtCSV("GrossAdvanceReceived")
                        Else
                            CheckGSTfinal = 0
                        End If

                        ' Each half is rate × advance / 200. It is multiplied by 0.65 when the
                        ' applicable percent is neither null, "0" nor blank, then rounded to 2
                        ' places, to even at midpoints. Example: rate 18 and advance 1000 give 90
                        ' for camt and for samt, or 58.5 at 65%.
                        If StrPosCsv1 = StrGSTIN1 Then ' Intra state supply, CGST + SGST
                            Dim Camt As Decimal = 0
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                Camt = Math.Round((CGSTfinal * CheckGSTfinal) / 200, 2)
                            Else
                                If (DtCSV("ApplicablePercentofTaxRate") = "0" Or
                          DtCSV("ApplicablePercentofTaxRate").trim() = "") Then
                                    Camt = Math.Round((CGSTfinal * CheckGSTfinal) / 200, 2)
                                Else
                                    Camt = Math.Round((((CGSTfinal * CheckGSTfinal) / 200)) * (65 / 100), 2)

                                End If
                            End If
                            Select Case (DtJSONrow1(0)("jsonfieldname"))

                                Case ("camt")
                                    ' The camt row also writes iamt as 0, so an intra-state item
                                    ' carries all three amounts once; the iamt row emits nothing
                                    ' in this case.
                                    jsonLine = (AddDoubleQuotesTostr("iamt") & ":0," & AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & Camt & ",")
                                Case ("samt")
                                    jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & Camt & ",")
                            End Select
                        Else ' Inter state supply, IGST
                            ' Integrated tax is rate × advance / 100; for example, 18 and 1000
                            ' give 180, or 117 at 65%.
                            Dim Iamt As Decimal = 0
                            If IsDBNull(DtCSV("ApplicablePercentofTaxRate")) Then
                                Iamt = Math.Round(((CGSTfinal * CheckGSTfinal) / 100), 2)
                            Else
                                If DtCSV("ApplicablePercentofTaxRate") = "0" Or
                          DtCSV("ApplicablePercentofTaxRate").trim() = "" Then
                                    Iamt = Math.Round(((CGSTfinal * CheckGSTfinal) / 100), 2)
                                Else
                                    Iamt = (Math.Round((((CGSTfinal * CheckGSTfinal) / 100)) * (65 / 100), 2))
                                End If
                            End If
                            ' The iamt row writes camt and samt as 0, and the camt and samt rows
                            ' emit nothing for inter-state supply, so no key appears twice.
                            If (DtJSONrow1(0)("jsonfieldname")) = "iamt" Then
                                jsonLine = (AddDoubleQuotesTostr(DtJSONrow1(0)("jsonfieldname")) & ":" & Iamt & "," & AddDoubleQuotesTostr("camt") & ":0," & AddDoubleQuotesTostr("samt") & ":0,")
                            End If
                        End If
                    End If
            End Select
        End If
        getJsonValuePairAt = jsonLine
    End Function
    ''' <summary>
    ''' Returns "at":[...], or an empty string when dtat has no rows. The rows first pass through
    ''' SetColHeadings and AddSequenceNoColomnDt, then are grouped by each distinct place of supply.
    ''' </summary>
    Function AtJSONGenerator(ByVal dtat As DataTable, ByVal GSTIN As String) As String
        Dim DtJSONControlRows As DataTable = Me.DtJSONControl.Select("CSVfilename='at'").CopyToDataTable()
        dtat = SetColHeadings(dtat, DtJSONControlRows)
        dtat = AddSequenceNoColomnDt(dtat)
        Dim uniquelistJSONGstnct As List(Of String) = New List(Of String)
        Dim strresult As String = ""
        Dim strAT As String
        If (dtat.Rows.Count > 0) Then
            strAT = AddDoubleQuotesTostr("at") & ":["
            uniquelistJSONGstnct = GetUniquevaluelist(dtat, "PlaceOfSupply", "AT")
            Dim jsonresult As String = ""
            Dim cl As Integer = uniquelistJSONGstnct.Count
            For l As Integer = 0 To cl - 1
                ' An invalid place of supply stops the program before any of its rows are
                ' converted.
                If validatePOS(uniquelistJSONGstnct(l)) = False Then
                    MsgBox("In Csv AT file, Place of Supply : " & """" & uniquelistJSONGstnct(l) & """" & " is invalid. Please check file again.")
                    End
                End If

                Dim DtB2Brow = dtat.Select("PlaceOfSupply ='" + uniquelistJSONGstnct(l) + "'")
                Dim sortColumn As String = "PlaceOfSupply"
                ' Each call returns the whole strfinalAt buffer, not just this group, so after the
                ' loop jsonresult holds every group. Each call starts at control row 0 and takes
                ' group-level fields from the group's first row.
                jsonresult = ProcessDtCSVJSONAt(uniquelistJSONGstnct(l), DtJSONControlRows, DtB2Brow, 0, 0, sortColumn, GSTIN)

            Next
            ' Every group ends with "},", so the last comma is cut before the array is closed.
            If jsonresult.Length > 0 Then
                jsonresult = jsonresult.Remove(jsonresult.Length - 1)
            End If
            strresult = strAT & jsonresult & "]"
        End If
        AtJSONGenerator = strresult
    End Function
    ''' <summary>
    ''' Walks control rows from startIndex, writing fields of row dtB2Bcsv(dtB2Bcsv1). A levelfield
    ''' row opens a nested array and marks the next index; on reaching it, the method recurses once
    ''' per group row from that index. Fields after the levelfield thus form one object per CSV row,
    ''' while fields before it appear once per group. Example: control rows A, levelfield L, B, C
    ''' with two rows give {A,"L":[{B,C},{B,C}]},.
    ''' </summary>
    Public Function ProcessDtCSVJSONAt(ctin As String, dtjsoncsv As DataTable, dtB2Bcsv As DataRow(), startIndex As Integer, dtB2Bcsv1 As Integer, firstsortvalue As String, GSTIN As String) As String
        Dim strresult As String
        Dim LevelIndex As Integer = -1
        For i As Integer = startIndex To dtjsoncsv.Rows.Count - 1
            If (Not LCase(dtjsoncsv.Rows(i)("csvcolname")) = "levelfield") Then
                Dim csvColName As String = dtjsoncsv.Rows(i)("CSVcolName")
                Dim jsonValue As String = ""
                Dim dtnew As New DataTable
                dtnew = dtB2Bcsv.CopyToDataTable()
                ' In the recursive call LevelIndex stays -1, so this branch runs only in the outer
                ' call, and the inner call, starting past 0, adds no leading brace.
                If i = LevelIndex Then
                    Dim DtB2Browfirstsort = dtnew.Select(firstsortvalue & "=" & "'" & ctin & "'")
                    For k As Integer = 0 To (DtB2Browfirstsort.Length - 1)
                        Me.strfinalAt = Me.strfinalAt & "{"
                        ProcessDtCSVJSONAt(ctin, dtjsoncsv, DtB2Browfirstsort, i, k, firstsortvalue, GSTIN)
                        Me.strfinalAt = Me.strfinalAt & "},"
                    Next
                    ' Cuts the comma after the last item, then closes the array and the group
                    ' object; AtJSONGenerator cuts the final group's trailing comma.
                    Me.strfinalAt = Me.strfinalAt.Remove((Me.strfinalAt.Length - 1))
                    Me.strfinalAt = Me.strfinalAt & "]},"
                    ' Moves i to the last index so the For loop ends, since the recursive calls
                    ' already wrote the remaining fields.
                    i = dtjsoncsv.Rows.Count - 1
                ElseIf i = dtjsoncsv.Rows.Count - 1 Then
                    ' The last control field closes an object, so its trailing comma is removed;
                    ' this relies on that field always yielding a non-empty fragment.
                    jsonValue = getJsonValuePairAt(csvColName, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                    jsonValue = jsonValue.Remove((jsonValue.Length - 1))
                ElseIf (i = 0) Then
                    jsonValue = "{" & getJsonValuePairAt(csvColName, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN)
                Else
                    jsonValue = (getJsonValuePairAt(csvColName, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), GSTIN))
                End If

                Me.strfinalAt = Me.strfinalAt & jsonValue
            Else
                Dim jsonlevelfield As String = ""
                jsonlevelfield = dtjsoncsv.Rows(i)("jsonfieldname")
                jsonlevelfield = AddDoubleQuotesTostr(jsonlevelfield) & ":["
                ' Marks the following control row as the start of the per-row items.
                LevelIndex = i + 1
                Me.strfinalAt = Me.strfinalAt & jsonlevelfield
            End If
        Next
        strresult = Me.strfinalAt
        Return strresult
    End Function

End Class
