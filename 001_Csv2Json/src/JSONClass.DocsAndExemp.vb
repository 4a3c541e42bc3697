' Builds two JSON fragments as strings from CSV tables, driven by a control table whose rows map
' CSV columns to JSON field names, a method code and a data type. The docs path groups rows by
' NatureofDocument, writes group-level fields from each group's first row, then writes one nested
' object per row after a control row marked levelfield. The exemp path writes one flat object per
' CSV row. Both processors append to a class-level string and return all of it, and each field
' pair ends in a comma that the caller trims before closing a bracket. Required values that are
' empty or not recognised show a message box and end the program.
Option Strict Off
Imports System.Collections.Generic
Imports System.Data
Imports VB = Microsoft.VisualBasic
Imports System.Linq

Partial Public Class JSONClass

    ''' <summary>
    ''' Returns one "name":value, pair for a CSV column, or an empty string when the column has no
    ''' control row or its method is null. Method A copies the CSV value, and method C derives a
    ''' value from the document type, the counts or the row position.
    ''' </summary>
    Public Function getJsonValuePairDocs(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow, ByVal rowindex As Integer) As String

        ' Only the first control row matching the column name is used.
        Dim DrCSV As DataRow() = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim Str As String = ""
        If (DrCSV.Count > 0) Then
            If Not IsDBNull(DrCSV(0)("method")) Then
                Dim switch As Object = DrCSV(0)("method")

                Select Case switch
                    Case "A"

                        Dim csvvalue As String = ConvertToString(DtCSV(Csvcolname)).Trim

                        ' This check lowercases datatype1, as the formatting below does, so a
                        ' control row typed "string" also stops on an empty value.
                        If (csvvalue = "" And VB.LCase(DrCSV(0)("datatype1").ToString.Trim) = "string") Then

                            If IsDBNull(DtCSV("NatureofDocument")) Then
                                ' End stops the whole program at once, so no partial JSON reaches
                                ' the caller.
                                MsgBox("In Csv DOCS file,Nature of Document cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                End
                            Else
                                MsgBox("Incomplete/Invalid values in Csv DOCS file for Nature of Document : " & DtCSV("NatureofDocument") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")

                                End
                            End If
                        End If

                        Select Case VB.LCase(DrCSV(0)("datatype1").ToString().Trim())
                            Case "string"
                                Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(csvvalue) & ","
                            ' Int values are written unquoted, and an empty cell becomes 0. Any
                            ' datatype other than string or int yields an empty string.
                            Case "int"
                                If Not (String.IsNullOrEmpty(csvvalue)) Then
                                    Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & csvvalue & ","
                                Else
                                    Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":0" & ","
                                End If
                        End Select

                    Case "C"

                        ' Maps the exact, case-sensitive NatureofDocument text to a number from 1
                        ' to 12; for example "Credit Note" gives 5.
                        If Csvcolname = "DefinedNum" Then

                            Dim Des As String = ConvertToString(DtCSV("NatureofDocument"))
                            Dim doctype As Integer = 0
                            Select Case Des
                                Case "Invoices for outward supply"
                                    doctype = 1
                                Case "Invoices for inward supply from unregistered person"
                                    doctype = 2
                                Case "Revised Invoice"
                                    doctype = 3
                                Case "Debit Note"
                                    doctype = 4
                                Case "Credit Note"
                                    doctype = 5
                                Case "Receipt Voucher"
                                    doctype = 6
                                Case "Payment Voucher"
                                    doctype = 7
                                Case "Refund Voucher"
                                    doctype = 8
                                Case "Delivery Challan for job work"
                                    doctype = 9
                                Case "Delivery Challan for supply on approval"
                                    doctype = 10
                                Case "Delivery Challan in case of liquid gas"
                                    doctype = 11
                                Case "Delivery Challan in case other than by way of supply(excluding at S no.9 to 11)"
                                    doctype = 12
                            End Select
                            ' A doctype of 0 means no case matched, because of either an empty
                            ' cell or unknown text.
                            If doctype = 0 Then
                                If IsDBNull(DtCSV("NatureofDocument")) Then
                                    MsgBox("In Csv DOCS file,Nature of Document cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv DOCS file for ColumnName : Nature of Document  in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If

                            End If

                            Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & doctype & ","
                        ElseIf Csvcolname = "NA" Then

                            ' NA is the net count, TotalNumber minus Cancelled, with nulls as 0;
                            ' for example 50 issued and 3 cancelled gives 47.
                            Dim TotalNumber As Integer = 0
                            If IsDBNull(DtCSV("TotalNumber")) = False Then
                                TotalNumber = DtCSV("TotalNumber")
                            Else
                                TotalNumber = 0
                            End If
                            Dim Cancelled As Integer = 0

                            If IsDBNull(DtCSV("Cancelled")) = False Then
                                Cancelled = DtCSV("Cancelled")
                            Else
                                Cancelled = 0
                            End If

                            Dim totnet As Integer = TotalNumber - Cancelled
                            Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & totnet & ","
                        Else
                            ' Any other method C column gets the row's 1-based position within its
                            ' group, so index 0 is written as 1.
                            Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & rowindex + 1 & ","
                        End If
                End Select
            End If
        End If

        Return Str
    End Function

    Public Function DocsJSONGenerator(ByVal dtDocs As DataTable) As String
        ' Only the docs rows of the control table are used, and their order fixes the order of
        ' JSON fields.
        Dim DtJSONControlDocs As DataTable = DtJSONControl.Select("CSVfilename='docs'").CopyToDataTable()
        dtDocs = SetColHeadings(dtDocs, DtJSONControlDocs)
        dtDocs = AddSequenceNoColomnDt(dtDocs)

        Dim Str As String = ""
        Dim strjsonfldName As String = ""

        If (dtDocs.Rows.Count > 0) Then
            ' Control row 0 only names the outer array, which is why processing starts at control
            ' row 1.
            strjsonfldName = DtJSONControlDocs.Rows(0)("jsonfieldname").ToString()
            strjsonfldName = AddDoubleQuotesTostr(strjsonfldName)

            Str = AddDoubleQuotesTostr("doc_issue") & ":{" & strjsonfldName & ":["
            ' One group object is emitted per distinct NatureofDocument value.
            Dim nod As List(Of String) = GetUniquevaluelist(dtDocs, "NatureofDocument", "DOCS")

            Dim Strfinal As String = ""
            For intctin As Integer = 0 To nod.Count - 1
                ' Single quotes are doubled so the value stays a valid DataTable filter literal.
                Dim DRarr As DataRow() = dtDocs.Select("NatureofDocument ='" & Replace(nod(intctin), "'", "''") & "'")
                ' Strfinal is overwritten on each pass, but the processor returns the whole
                ' accumulated strfinalDocs, so the last return holds every group.
                Strfinal = ProcessDtCSVJSONDocs(nod(intctin), DtJSONControlDocs, DRarr, 1, 0, "NatureofDocument")
            Next
            If Strfinal.Length > 0 Then
                ' Drops the comma after the last group's "}," before the array is closed.
                Strfinal = Strfinal.Remove(Strfinal.Length - 1)
            End If

            Str = Str & Strfinal & "]}"

        End If

        Return Str
    End Function
    ''' <summary>
    ''' Walks control rows from startIndex and appends to strfinalDocs. Group fields come from row
    ''' dtB2Bcsv1 of dtB2Bcsv. On a levelfield row it opens a nested array and recurses once per
    ''' group row. For example, with control rows DefinedNum, levelfield and per-row fields, a
    ''' two-row "Credit Note" group yields {"x":5,"lvl":[{...row 1...},{...row 2...}]},.
    ''' </summary>
    Public Function ProcessDtCSVJSONDocs(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv() As DataRow, ByVal startIndex As Integer _
                                   , ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String) As String
        ' Stays -1 until a levelfield row is seen, so each recursive call, which starts fresh,
        ' treats its rows as plain fields.
        Dim levelstartindex As Integer = -1
        For i As Integer = startIndex To dtjsoncsv.Rows.Count - 1

            ' The levelfield marker is matched case-insensitively.
            If Not (VB.LCase(dtjsoncsv.Rows(i)("csvcolname")) = "levelfield") Then

                Dim csvcolname As String = dtjsoncsv.Rows(i)("CSVcolName")
                Dim str As String = ""
                Dim dtB2BcsvD As New DataTable
                dtB2BcsvD = dtB2Bcsv.CopyToDataTable()

                ' This is the first control row after the levelfield marker, where the per-row
                ' nested objects begin.
                If i = levelstartindex Then
                    Dim drb2b() As DataRow = dtB2BcsvD.Select(firstsortvalue & "='" & Replace(ctin, "'", "''") & "'")
                    For j As Integer = 0 To drb2b.Length - 1
                        strfinalDocs = strfinalDocs & "{"
                        ' Each recursive call restarts at this control row for group row j and
                        ' writes directly into strfinalDocs, so its return value is not needed.
                        ProcessDtCSVJSONDocs(ctin, dtjsoncsv, drb2b, i, j, firstsortvalue)
                        strfinalDocs = strfinalDocs & "},"
                    Next
                    ' Replaces the comma after the last nested object with the closing of the
                    ' nested array and of the group object.
                    strfinalDocs = strfinalDocs.Remove(strfinalDocs.Length - 1)
                    strfinalDocs = strfinalDocs & "]},"

                    ' Moves the loop variable to the end so the For loop exits, because the
                    ' recursion has already written the remaining control rows.
                    i = dtjsoncsv.Rows.Count - 1

                ElseIf i = (dtjsoncsv.Rows.Count - 1) Then

                    ' The last control row's pair loses its trailing comma, since a bracket always
                    ' follows it.
                    str = getJsonValuePairDocs(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), dtB2Bcsv1)
                    str = str.Remove(str.Length - 1)
                ElseIf i = 1 Then

                    ' The check is on absolute index 1, so only the top-level call opens the group
                    ' object here. Recursive calls start later, and their "{" is written by the
                    ' caller.
                    str = "{" & getJsonValuePairDocs(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), dtB2Bcsv1)
                Else
                    str = getJsonValuePairDocs(csvcolname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), dtB2Bcsv1)
                End If

                strfinalDocs = strfinalDocs & str
            Else
                Dim strjoinfldname As String = ""
                strjoinfldname = dtjsoncsv.Rows(i)("jsonfieldname")
                strjoinfldname = AddDoubleQuotesTostr(strjoinfldname) & ":["
                ' The next control row is marked as the start of the nested level.
                levelstartindex = i + 1
                strfinalDocs = strfinalDocs & strjoinfldname

            End If

        Next

        Return strfinalDocs

    End Function

    ''' <summary>
    ''' Builds one pair for a nil or exempt row in the same way as the docs version, but method A
    ''' has no empty-value stop. Method C always writes a supply code derived from Description,
    ''' whatever the column is.
    ''' </summary>
    Public Function getJsonValuePairExemp(ByVal Csvcolname As String, ByVal DtjsonStruc As DataTable, ByVal DtCSV As DataRow) As String

        Dim DrCSV As DataRow() = DtjsonStruc.Select("csvcolname ='" & Csvcolname & "'")
        Dim Str As String = ""
        If (DrCSV.Count > 0) Then
            If Not IsDBNull(DrCSV(0)("method")) Then
                Dim switch As Object = DrCSV(0)("method")

                Select Case switch
                    Case "A"

                        Dim csvvalue As String = ConvertToString(DtCSV(Csvcolname)).Trim

                        Select Case VB.LCase(DrCSV(0)("datatype1").ToString().Trim())
                            Case "string"
                                Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(csvvalue) & ","

                            Case "int"
                                If Not (String.IsNullOrEmpty(csvvalue)) Then
                                    Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & csvvalue & ","
                                Else
                                    Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":0" & ","
                                End If

                        End Select

                    Case "C"

                        Dim strCustCode As String = ""
                        ' Only these four exact Description texts are accepted; anything else ends
                        ' the program.
                        Select Case ConvertToString(DtCSV("Description"))
                            Case "Inter-State supplies to registered persons"
                                strCustCode = "INTRB2B"
                            Case "Intra-State supplies to registered persons"
                                strCustCode = "INTRAB2B"
                            Case "Inter-State supplies to unregistered persons"
                                strCustCode = "INTRB2C"
                            Case "Intra-State supplies to unregistered persons"
                                strCustCode = "INTRAB2C"
                            Case Else
                                If IsDBNull(DtCSV("Description")) Then
                                    MsgBox("In Csv EXEMP file,Description cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                Else
                                    MsgBox("Incomplete/Invalid values in Csv EXEMP file for Description : " & DtCSV("Description") & " and ColumnName : " & Csvcolname & " in Row No. " & DtCSV("seqno") & "")
                                    End
                                End If

                        End Select
                        Str = AddDoubleQuotesTostr(DrCSV(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(strCustCode) & ","

                End Select
            End If
        End If

        Return Str
    End Function

    Public Function ExempJSONGenerator(ByVal dtExemp As DataTable) As String
        ' Only the exemp rows of the control table are used, and row 0 supplies the outer array
        ' name.
        Dim DtJSONControlExemp As DataTable = DtJSONControl.Select("CSVfilename='exemp'").CopyToDataTable()
        dtExemp = SetColHeadings(dtExemp, DtJSONControlExemp)
        dtExemp = AddSequenceNoColomnDt(dtExemp)

        Dim Str As String = ""
        Dim strjsonfldName As String = ""

        If (dtExemp.Rows.Count > 0) Then
            strjsonfldName = DtJSONControlExemp.Rows(0)("jsonfieldname").ToString()
            strjsonfldName = AddDoubleQuotesTostr(strjsonfldName)

            Str = AddDoubleQuotesTostr("nil") & ":{" & strjsonfldName & ":["

            Dim strfinal As String = ""
            For intRow As Integer = 0 To dtExemp.Rows.Count - 1
                Dim DRarr As DataRow = dtExemp.Rows(intRow)
                ' Each CSV row becomes its own object, and the processor's return already holds
                ' every earlier row's output.
                strfinal = ProcessDtCSVJSONExemp(DtJSONControlExemp, DRarr, 1)

            Next
            If strfinal.Length > 0 Then
                strfinal = strfinal.Remove(strfinal.Length - 1)
            End If

            Str = Str & strfinal & "]}"

        End If

        Return Str
    End Function
    ''' <summary>
    ''' Appends one object for a CSV row, then replaces the final pair's comma with "},". For
    ''' example, pairs "a":1,"b":"X", become {"a":1,"b":"X"},.
    ''' </summary>
    Public Function ProcessDtCSVJSONExemp(ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow, ByVal startIndex As Integer) As String

        For i As Integer = startIndex To dtjsoncsv.Rows.Count - 1

            Dim csvcolname As String = dtjsoncsv.Rows(i)("CSVcolName")
            Dim str As String = ""

            ' The object opens at the NilRatedSupplies column, so that column must be the first
            ' control row processed.
            If csvcolname = "NilRatedSupplies" Then

                str = "{" & getJsonValuePairExemp(csvcolname, dtjsoncsv, dtB2Bcsv)

            Else
                str = getJsonValuePairExemp(csvcolname, dtjsoncsv, dtB2Bcsv)
            End If

            strfinalExemp = strfinalExemp & str
        Next
        strfinalExemp = strfinalExemp.Remove(strfinalExemp.Length - 1)
        strfinalExemp = strfinalExemp & "},"
        Return strfinalExemp
    End Function

End Class
