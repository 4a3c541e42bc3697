' Builds the JSON text for three return sections from CSV-loaded DataTables, driven by a control
' table (DtJSONControl) that lists each section's fields in output order. Each generator picks its
' section's mapping rows, renames and numbers the CSV columns, groups rows by a key column, and
' hands each group to a recursive walker. The walker appends to a shared class-level string rather
' than returning fresh text, so callers keep only the last returned value. Invalid tax IDs, unit
' codes or short strings show a message and end the whole process with End.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports System.IO

Partial Public Class JSONClass
#Region "Global Variables Declaration"
#End Region
#Region "Common Function Declaration"
    ''' <summary>
    ''' Returns the first length characters, e.g. ("27ABCDE", 2) gives "27"; a shorter input makes
    ''' Substring throw, which shows a message and ends the application.
    ''' </summary>
    Public Function StartLetter(ByVal value1 As String, ByVal length As Integer, ByVal csvfilename As String) As String
        Dim one As String = ""
        Try
            one = value1.Substring(0, length)
        Catch ex As Exception
            MsgBox("The length of string is less than the required length :(" + length.ToString + ") in " + csvfilename + " file ")
            End
        End Try
        Return one
    End Function

    ''' <summary>
    ''' Any text Convert.ToDateTime can parse under the current culture becomes dd-MM-yyyy, e.g.
    ''' "2017-07-05" gives "05-07-2017"; blank or unparseable input yields "*".
    ''' </summary>
    Public Function DateConv(ByVal value1 As String) As String
        Dim date1 As String = "*"
        If value1.Trim().Length > 0 Then
            Try
                date1 = Convert.ToDateTime(value1).ToString("dd-MM-yyyy")
            Catch ex As Exception
                date1 = "*"
            End Try
        End If
        Return date1
    End Function

    ''' <summary>
    ''' Zero-pads day and month, e.g. "5/7/2017" becomes "05/07/2017"; an empty string returns "".
    ''' The input needs at least three slash-separated parts because a(2) is read without a check.
    ''' </summary>
    Public Function DateConvEWAY(ByVal value1 As String) As String
        Dim a As String()
        Dim date1 As String = ""
        Dim dd As String = ""
        Dim mm As String = ""
        If value1 <> "" Then
            a = Split(value1, "/")
            dd = a(0).PadLeft(2, "0"c)
            mm = a(1).PadLeft(2, "0"c)
            date1 = dd + "/" + mm + "/" + a(2)
        End If
        Return date1
    End Function
    ''' <summary>
    ''' Renames columns in place from the mapping's WithSpaceCSVcolName to CSVcolName and returns
    ''' the same table.
    ''' </summary>
    Public Function RemoveSpacecolunmnanmedt(ByVal dtCSV As DataTable, ByVal DtCSVJson As DataTable) As DataTable
        ' Headers are captured before any renaming, so each lookup matches the CSV's original
        ' names; mapping rows with a null source name or a name absent from the CSV are skipped.
        Dim lstcsvheaders As List(Of String) = New List(Of String)
        For Each col1 As DataColumn In dtCSV.Columns
            lstcsvheaders.Add(col1.ColumnName)
        Next
        Dim k As Integer

        For k = 0 To DtCSVJson.Rows.Count - 1
            If (IsDBNull(DtCSVJson.Rows(k)("WithSpaceCSVcolName")) = False) Then
                If (lstcsvheaders.IndexOf(DtCSVJson.Rows(k)("WithSpaceCSVcolName")) >= 0) Then
                    dtCSV.Columns(DtCSVJson.Rows(k)("WithSpaceCSVcolName")).ColumnName = DtCSVJson.Rows(k)("CSVcolName") 'Change the name of column of datatable to Json attribute as per the attribute mapping from CSV to Json
                End If
            End If
        Next
        Return dtCSV
    End Function
    ''' <summary>
    ''' Adds a 1-based row number, stored in an untyped (string) column. A second call on the same
    ''' table fails because the column name already exists.
    ''' </summary>
    Public Function AddSequenceNoColomnDt(ByVal dtCSV As DataTable) As DataTable
        dtCSV.Columns.Add("seqno")
        Dim i As Integer
        For i = 0 To dtCSV.Rows.Count - 1
            dtCSV.Rows(i)("seqno") = i + 1
        Next
        Return dtCSV
    End Function
#End Region
#Region "B2B Function"

#Region "Make JSON file for B2B"
    Public Function B2BJSONGenerator(ByVal dtB2B As DataTable, ByVal Gstin As String) As String
        ' This runs outside the Try, so a mapping table with no 'b2b' rows makes CopyToDataTable
        ' throw straight to the caller.
        Dim dtB2Bjson As DataTable = DtJSONControl.Select("CSVfilename='b2b'").CopyToDataTable() 'Extarcts B2B Json data field details from Defference table
        ' B2B Json data field deatial
        Dim b2bjsonlist As String = ""
        Try
            dtB2B = SetColHeadings(dtB2B, dtB2Bjson)

            dtB2B = AddSequenceNoColomnDt(dtB2B) 'Add seq no Colomn

            'Make JSON list
            Dim Ctinlist As List(Of String) = New List(Of String)

            ' An empty input table returns "" rather than an empty array.
            If dtB2B.Rows.Count > 0 Then
                b2bjsonlist = AddDoubleQuotesTostr("b2b") + ":["
                Ctinlist = GetUniquevaluelist(dtB2B, "GSTINUINofRecipient", "B2B")
                Dim tempstr As String = ""
                For num1 = 0 To Ctinlist.Count - 1
                    ' The first invalid recipient ID stops the whole program, so no partial JSON
                    ' is returned.
                    If validateGSTIN(Ctinlist.Item(num1)) = False Then 'check if GSTIN of B2B.CSV file is correct format or not 
                        MsgBox("In Csv B2B file, GSTIN/UIN of Recipient :" + Chr(34) + Ctinlist.Item(num1) + Chr(34) + " is invalid.Please check file again.")
                        End
                    End If
                    Dim selectedrows As DataRow() = dtB2B.Select("GSTINUINOfRecipient ='" + Ctinlist.Item(num1) + "'")
                    ' Each call returns the entire shared strfinal, so tempstr after the last
                    ' recipient already holds every recipient's objects.
                    tempstr = ProcessDtCSVJSON(Ctinlist.Item(num1), dtB2Bjson, selectedrows, 0, 0, "GSTINUINofRecipient", "InvoiceNumber", Gstin, "B2B")
                Next

                ' Drops the trailing comma left after the last recipient object before closing the
                ' array.
                If tempstr.Length > 0 Then
                    tempstr = tempstr.Remove(tempstr.Length - 1)
                End If
                b2bjsonlist = b2bjsonlist + tempstr + "]"


            End If

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return b2bjsonlist
    End Function
    ''' <summary>
    ''' Walks the section's mapping rows from startIndex, writing one JSON field per row from row
    ''' dtB2Bcsv1 of the given rows. A mapping row named "levelfield" opens a nested object
    ''' (itm_det) or array; for an array, the next mapping row becomes the grouping row.
    ''' </summary>
    Public Function ProcessDtCSVJSON(ByVal ctin As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow(), ByVal startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal firstsortvalue As String, ByVal secondsortvalue As String, ByVal Gstin As String, ByVal CsvFileName As String) As String

        'For remove or end field in JSON structure
        Dim intstrt As Integer
        Try
            Dim intstart As Integer = -1


            ' Setting intstrt to the last index inside a branch ends this loop once the nested
            ' rows have been written by recursion.
            For intstrt = startIndex To dtjsoncsv.Rows.Count - 1
                'for checking level processing
                If Not (LCase(dtjsoncsv.Rows(intstrt)("csvcolname")) = "levelfield") Then
                    Dim strcsvcolumnname As String = dtjsoncsv.Rows(intstrt)("CSVcolName")
                    Dim strfinal1 As String = ""

                    Dim crtdt1 As DataTable = New DataTable()

                    ' Copies the rows into a table so Select can filter them; an empty row array
                    ' makes CopyToDataTable throw.
                    crtdt1 = dtB2Bcsv.CopyToDataTable()

                    ' intstart is local and starts at -1, so inside a recursive call the grouping
                    ' row is written as an ordinary field; this is how each group emits its own
                    ' key fields.
                    If intstrt = intstart Then ' check if it is level 
                        Dim ctinlist1 As List(Of String) = getUniquevalueforvaluelist(ctin, dtB2Bcsv, firstsortvalue, secondsortvalue, CsvFileName)
                        If strcsvcolumnname = "(Incremental field)" Then
                            ' Here ctin is the group value passed down from the grouping branch,
                            ' so this keeps only that group's rows, e.g. one invoice's item lines.
                            ' Each line is written by a recursive call reading row i.
                            Dim selectedincrementrows As DataRow() = crtdt1.Select(secondsortvalue + "='" + ctin.Replace("'", "''") + "'")
                            For i = 0 To selectedincrementrows.Length - 1
                                strfinal = strfinal + "{"
                                ProcessDtCSVJSON(ctin, dtjsoncsv, selectedincrementrows, intstrt, i, firstsortvalue, secondsortvalue, Gstin, CsvFileName)
                                strfinal = strfinal + "}},"
                            Next
                            ' Removes the comma after the last item object so the array closes
                            ' cleanly.
                            strfinal = strfinal.Remove(strfinal.Length - 1)
                            intstrt = dtjsoncsv.Rows.Count - 1
                        Else

                            ' For group values A and B this appends "{…]}," twice; the last comma
                            ' is then removed and "]}," closes the enclosing array and object.
                            For i = 0 To ctinlist1.Count - 1
                                strfinal = strfinal + "{"
                                Dim selectedrows As DataRow() = crtdt1.Select(strcsvcolumnname + "='" + ctinlist1.Item(i).Replace("'", "''") + "'")
                                ProcessDtCSVJSON(ctinlist1.Item(i), dtjsoncsv, selectedrows, intstrt, 0, firstsortvalue, secondsortvalue, Gstin, CsvFileName)
                                strfinal = strfinal + "]},"
                            Next
                            strfinal = strfinal.Remove(strfinal.Length - 1)
                            strfinal = strfinal + "]},"
                            intstrt = dtjsoncsv.Rows.Count - 1
                        End If

                    ElseIf intstrt = dtjsoncsv.Rows.Count - 1 Then
                        ' The last mapping field drops the final character that getJsonValuePair
                        ' returns, so no separator precedes the closing brace.
                        strfinal1 = getJsonValuePair(strcsvcolumnname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), Gstin, CsvFileName)
                        strfinal1 = strfinal1.Remove(strfinal1.Length - 1)

                    ElseIf intstrt = 0 Then
                        ' The first mapping field also opens the object for this recipient or
                        ' group.
                        strfinal1 = "{" + getJsonValuePair(strcsvcolumnname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), Gstin, CsvFileName)

                    Else
                        strfinal1 = getJsonValuePair(strcsvcolumnname, dtjsoncsv, dtB2Bcsv(dtB2Bcsv1), Gstin, CsvFileName)

                    End If
                    strfinal = strfinal + strfinal1
                Else
                    Dim tmpstr As String = ""
                    tmpstr = dtjsoncsv.Rows(intstrt)("jsonfieldname")
                    ' itm_det opens an object without setting a grouping row; any other level
                    ' opens an array whose next mapping row groups the data.
                    If tmpstr = "itm_det" Then
                        tmpstr = AddDoubleQuotesTostr(tmpstr) + ":{"
                    Else
                        tmpstr = AddDoubleQuotesTostr(tmpstr) + ":["
                        intstart = intstrt + 1
                    End If
                    strfinal = strfinal + tmpstr
                End If
            Next
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
            ' The buffer holds a broken section, so the run ends here, as for invalid values.
            End
        End Try

        ' Returns the shared buffer, so recursive callers ignore this value and only top-level
        ' callers use it.
        Return strfinal

    End Function
#End Region
#End Region

#Region "B2BA Function"
    Public Function B2BAJSONGenerator(ByVal dtB2ba As DataTable, ByVal gstin As String) As String
        B2BAJSONGenerator = ""
        Try
            Dim dtB2Bajson As DataTable = DtJSONControl.Select("CSVfilename='b2ba'").CopyToDataTable() 'Extarcts B2B Json data field details from Defference table
            dtB2ba = SetColHeadings(dtB2ba, dtB2Bajson)
            dtB2ba = AddSequenceNoColomnDt(dtB2ba) 'Add seq no Colomn
            'Make JSON list
            Dim Ctinlist As List(Of String) = New List(Of String)
            If dtB2ba.Rows.Count > 0 Then
                B2BAJSONGenerator = AddDoubleQuotesTostr("b2ba") + ":["
                Ctinlist = GetUniquevaluelist(dtB2ba, "GSTINUINofRecipient", "B2BA")
                Dim tempstr As String = ""
                ' Clears the shared buffer so earlier output is not repeated in this section.
                strfinal = ""
                For num1 = 0 To Ctinlist.Count - 1
                    If validateGSTIN(Ctinlist.Item(num1)) = False Then 'check if GSTIN of B2B.CSV file is correct format or not 
                        MsgBox("In Csv B2BA file, GSTIN/UIN of Recipient :" + Chr(34) + Ctinlist.Item(num1) + Chr(34) + " is invalid.Please check file again.")
                        End

                    End If

                    Dim selectedrows As DataRow() = dtB2ba.Select("GSTINUINOfRecipient ='" + Ctinlist.Item(num1) + "'")
                    ' Groups by recipient, then by original invoice number, instead of the invoice
                    ' number used for B2B.
                    tempstr = ProcessDtCSVJSON(Ctinlist.Item(num1), dtB2Bajson, selectedrows, 0, 0, "GSTINUINofRecipient", "OriginalInvoiceNumber", gstin, "B2BA")
                Next
                If tempstr.Length > 0 Then
                    tempstr = tempstr.Remove(tempstr.Length - 1)
                End If
                B2BAJSONGenerator = B2BAJSONGenerator + tempstr + "]"
            End If
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return B2BAJSONGenerator
    End Function

#End Region

#Region "Hsn Function"
    Public Function HsnJSONGenerator(ByVal dtHsn As DataTable, ByVal gstin As String) As String
        HsnJSONGenerator = ""
        Try
            Dim dtHsnJson As DataTable = DtJSONControl.Select("CSVfilename='hsn'").CopyToDataTable() 'Extarcts HsnJSON Json data field details from Defference table
            dtHsn = SetColHeadings(dtHsn, dtHsnJson)
            dtHsn = AddSequenceNoColomnDt(dtHsn) 'Add seq no Colomn
            'Make JSON list
            Dim hsnjsonlist As List(Of String) = New List(Of String)
            Dim strhsn As String = ""
            If dtHsn.Rows.Count > 0 Then
                ' The first mapping row for 'hsn' supplies only the inner array name; field output
                ' starts at mapping index 1.
                strhsn = dtHsnJson.Rows(0)("jsonfieldname").ToString
                strhsn = AddDoubleQuotesTostr(strhsn)
                HsnJSONGenerator = AddDoubleQuotesTostr("hsn") + ":{" + strhsn + ":["
                For num1 = 0 To dtHsn.Rows.Count - 1
                    Dim hsn As String = ""
                    hsn = dtHsn.Rows(num1)("HSN")
                    ' Removes one leading apostrophe so values such as "'0401" and "0401" group
                    ' together.
                    If hsn.StartsWith("'") Then
                        hsn = hsn.Remove(0, 1)
                    End If
                    dtHsn.Rows(num1)("HSN") = hsn
                Next
                hsnjsonlist = GetUniquevaluelist(dtHsn, "HSN", "HSN")
                Dim tempstr As String = ""
                For num1 = 0 To hsnjsonlist.Count - 1
                    Dim selectedrows As DataRow() = dtHsn.Select("HSN ='" + hsnjsonlist.Item(num1) + "'")

                    ' Only the first row of each HSN group is checked, so its UQC stands for the
                    ' whole group; an empty or invalid UQC writes to the console and ends the
                    ' program.
                    If (IsDBNull(selectedrows(0)("UQC")) = False) Then 'Check whether HSN can be added in Hsn. csv file or not.
                        If validateUQC(selectedrows(0)("UQC")) = False Then 'check if UQC of HSN.CSV file is correct as per offline utility or not
                            Console.WriteLine("In HSN.CSV file, the value of UQC for Hsn no. " & selectedrows(0)("HSN") & " is not as per GSTOffline Utility")
                            End
                        Else
                            ' Like B2B, tempstr receives the cumulative strfinalHsn, so after the
                            ' loop it holds every entry.
                            tempstr = ProcessDtCSVJSONHsn(hsnjsonlist.Item(num1), dtHsnJson, selectedrows, 1, 0, gstin, "HSN")
                        End If
                    Else
                        Console.WriteLine("In HSN.CSV file, the value of UQC for HSN no. " & selectedrows(0)("HSN") & " can not be empty")
                        End
                    End If
                Next
                If tempstr.Length > 0 Then
                    tempstr = tempstr.Remove(tempstr.Length - 1)
                End If
                ' Closes both the inner array and the "hsn" object, giving "hsn":{"name":[…]}.
                HsnJSONGenerator = HsnJSONGenerator + tempstr + "]}"
            End If
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return HsnJSONGenerator
    End Function
    ''' <summary>
    ''' Writes one JSON object for every row in the group, so duplicate HSN rows become separate
    ''' numbered entries.
    ''' </summary>
    Public Function ProcessDtCSVJSONHsn(ByVal Hsn As String, ByVal dtjsoncsv As DataTable, ByVal dtB2Bcsv As DataRow(), ByVal startIndex As Integer, ByVal dtB2Bcsv1 As Integer, ByVal gstin As String, ByVal CsvFileName As String) As String
        Try
            For k = 0 To dtB2Bcsv.Length - 1

                Dim intstrt As Integer
                'For remove or end field in JSON structure
                For intstrt = startIndex To dtjsoncsv.Rows.Count - 1
                    Dim strcsvcolumnname1 As String = dtjsoncsv.Rows(intstrt)("CSVcolName")
                    Dim strfinal11 As String = ""

                    ' The incremental field opens the entry with the next counter value. With the
                    ' counter at 0, a two-row group gets 1 and 2, and the next group continues
                    ' from 3.
                    If strcsvcolumnname1 = "(Incremental field)" Then
                        _incrementalCounter = _incrementalCounter + 1
                        strfinal11 = "{" + AddDoubleQuotesTostr(dtjsoncsv.Rows(intstrt)("jsonfieldname")) + ":" & _incrementalCounter & ","
                    ElseIf strcsvcolumnname1 = "Description" Then

                        ' A null Description leaves strfinal11 empty, so that field is left out of
                        ' the entry.
                        If (IsDBNull(dtB2Bcsv(k)("Description")) = False) Then
                            strfinal11 = getJsonValuePair(strcsvcolumnname1, dtjsoncsv, dtB2Bcsv(k), gstin, CsvFileName)
                        End If

                    Else
                        strfinal11 = getJsonValuePair(strcsvcolumnname1, dtjsoncsv, dtB2Bcsv(k), gstin, CsvFileName)
                    End If
                    strfinalHsn += strfinal11
                Next
                ' Replaces the final separator with "}," to close the entry; the caller strips the
                ' last comma.
                strfinalHsn = strfinalHsn.Remove(strfinalHsn.Length - 1)
                strfinalHsn = strfinalHsn + "},"
            Next
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return strfinalHsn
    End Function

#End Region

End Class
