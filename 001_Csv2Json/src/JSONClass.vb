' Turns the section-wise CSV exports into one JSON text and writes it to disk. GSTR1_To_Json
' builds a path for each section from the folder and the two-digit month, then loads the control
' table from Csv2Json.csv and takes its column names from the table's own first row. Each section
' file then goes through ConvertToDt, RemoveSummaryHeadings and its section generator. Non-empty
' fragments are joined with ", " and wrapped in an object carrying gstin, fp, version and hash.
' EWayBill_To_Json follows the same read, strip, generate and write path for a single file. Most
' methods catch their own exceptions and show them in a message box, while some input errors end
' the whole process with End.
Imports System.IO

Partial Public Class JSONClass

    ''' <summary>
    ''' Control table for the return sections, refilled at each GSTR1_To_Json call. Rows whose Sno
    ''' is non-zero map a 1-based CSV column position to the name given in CsvColName, which
    ''' SetColHeadings applies.
    ''' </summary>
    Dim DtJSONControl As New DataTable
    ''' <summary>
    ''' Control table for the e-way bill export, filled by EWayBill_To_Json in the same way as
    ''' DtJSONControl.
    ''' </summary>
    Dim DtEWayBillJson As New DataTable


    Dim Lleft As Integer = 0
    ''' <summary>
    ''' Evaluated when the instance is created, so it records a row two above the bottom of the
    ''' console buffer at that moment.
    ''' </summary>
    Dim ltop As Integer = Console.BufferHeight - 2
    Dim strfinal As String = ""
    Dim strfinalHsn As String = ""
    Dim _incrementalCounter As Integer = 0
    Dim strfinalB2cl As String = ""
    Dim strfinalCdnr As String = ""
    Dim strfinalCdnra As String = ""
    Dim strfinalCdnur As String = ""
    Dim strfinalTxpd As String = ""
    Dim strfinalTxpda As String = ""
    Dim strfinalAt As String = ""
    Dim strfinalAta As String = ""
    Dim strfinalDocs As String = ""
    Dim strfinalExemp As String = ""
    Dim strfinalExp As String = ""
    Dim strfinalB2cs As String = ""
    Dim strfinalB2csa As String = ""
    Dim strfinalEWAY As String = ""

    ''' <summary>
    ''' Drops the leading non-data rows in place and returns the same table object. If an empty
    ''' table or a short one makes Rows(0) or RemoveAt throw, the catch reports it and the rows
    ''' already removed stay removed.
    ''' </summary>
    Public Function RemoveSummaryHeadings(ByVal DtFile As DataTable) As DataTable
        Try
            ' First row may contain headings like SUMMARY FOR B2B (REGD. DEALER)

            If UCase(Left(DtFile.Rows(0).Item(0).ToString, 8)) = "SUMMARY " Then

                ' A summary block is treated as four rows, so indexes 0 to 3 are removed, always
                ' at position 0 as the rows shift up.
                For ik1 As Integer = 0 To 3
                    DtFile.Rows.RemoveAt(0)
                Next
            Else
                ' Without a summary block only the single header line is removed, leaving data
                ' from row 0 on.
                DtFile.Rows.RemoveAt(0)
            End If

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return DtFile
    End Function

    ''' <summary>
    ''' Renames DtFile's positional columns (col0, col1 ...) to the names the control table gives,
    ''' so later code can address cells by name.
    ''' </summary>
    Public Function SetColHeadings(ByVal DtFile As DataTable, ByVal JsonControl As DataTable) As DataTable
        Try

            Dim Dtheadings As DataTable
            ' CopyToDataTable throws when no row passes the filter, which lands in the outer
            ' catch, shows a message and returns DtFile with its positional names.
            Dtheadings = JsonControl.Select("Sno <>  0  ").CopyToDataTable

            Try
                For i As Integer = 0 To Dtheadings.Rows.Count - 1
                    Dim colname As String = Dtheadings.Rows(i).Item("CsvColName").ToString
                    Dim sno As Integer = Dtheadings.Rows(i).Item("sno")
                    ' Sno is 1-based, so a control row with Sno 3 renames col2. An Sno beyond the
                    ' file's column count, or a name already used by another column, throws into
                    ' the inner catch, which ends the process.
                    DtFile.Columns(sno - 1).ColumnName = colname
                Next

            Catch ex As Exception
                MsgBox("CSV file structure is not as per GST offline utility")
                End
            End Try

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return DtFile
    End Function

    ''' <summary>
    ''' Same renaming as SetColHeadings, applied to the e-way bill file. It differs only in the
    ''' message shown before the process ends on a mismatch.
    ''' </summary>
    Public Function SetColHeadingsEWAY(ByVal DtFile As DataTable, ByVal JsonControl As DataTable) As DataTable
        Try

            Dim Dtheadings As DataTable
            Dtheadings = JsonControl.Select("Sno <>  0  ").CopyToDataTable

            Try
                For i As Integer = 0 To Dtheadings.Rows.Count - 1
                    Dim colname As String = Dtheadings.Rows(i).Item("CsvColName").ToString
                    Dim sno As Integer = Dtheadings.Rows(i).Item("sno")
                    DtFile.Columns(sno - 1).ColumnName = colname
                Next

            Catch ex As Exception
                MsgBox("CSV structure is not proper. Please update your EPL")
                End
            End Try

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return DtFile
    End Function

    ''' <summary>
    ''' Reads a delimited text file into a table of string columns named col0, col1 and so on. One
    ''' row is added per line, the header line included, so callers must strip those rows
    ''' themselves.
    ''' </summary>
    Public Function ConvertToDt(ByVal filename As String, ByVal separator As String) As DataTable
        Dim Dt As New DataTable
        Try
            ' A missing file is not an error here. It just leaves the table empty, and the row
            ' check further down then handles it.
            If Not File.Exists(filename) Then

            Else
                Using sr As New StreamReader(filename)
                    While Not sr.EndOfStream
                        Dim hdata() As String = sr.ReadLine().Split(separator)
                        ' Columns grow to the widest line seen so far. For example, "a,b" creates
                        ' col0 and col1, and a later "x,y,z" adds col2. Earlier rows then hold
                        ' DBNull in col2, and any shorter line leaves its trailing cells DBNull.
                        If hdata.Count > Dt.Columns.Count Or Dt.Columns.Count = 0 Then

                            For i As Integer = Dt.Columns.Count To hdata.Count - 1
                                Dt.Columns.Add("col" & (i.ToString))
                            Next
                        End If
                        ' Quotes are stripped only after splitting, so a comma inside a quoted
                        ' field still splits it into two cells.
                        hdata = removeDoubleQuotes(hdata)
                        Dt.Rows.Add(hdata.ToArray)
                    End While
                End Using
            End If
            ' A missing file and an existing but empty file both end the process here, after one
            ' message, so every file a caller asks for must exist and have at least one line.
            If (Dt.Rows.Count = 0) Then
                MsgBox(filename & " not exists ")
                End
            End If
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return Dt
    End Function

    ''' <summary>
    ''' Deletes every double-quote character anywhere in each field, not only the enclosing ones,
    ''' and changes the passed array in place before returning it.
    ''' </summary>
    Public Function removeDoubleQuotes(ByVal hdata As String()) As String()
        Try
            For i As Integer = 0 To hdata.Count - 1
                hdata(i) = Replace(hdata(i), """", "")

            Next
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
        Return hdata
    End Function

    ''' <summary>
    ''' Builds the e-way bill JSON from one CSV file. DtUserField is handed unchanged to
    ''' EWAYJSONGenerator, and the text that call returns is written to OutputEwayFile.
    ''' </summary>
    Public Sub EWayBill_To_Json(ByVal EWayFile As String, ByVal OutputEwayFile As String, ByVal DtUserField As DataTable)
        Try

            Dim GrandJson As String = ""
            DtEWayBillJson = ConvertToDt("Csv2Json.csv", ",")
            For icol As Integer = 0 To DtEWayBillJson.Columns.Count - 1
                ' Cells that are DBNull because the header line was shorter keep their positional
                ' colN names. Row 0 itself stays in the table as a data row.
                If Not IsDBNull(DtEWayBillJson.Rows(0).Item(icol)) Then
                    DtEWayBillJson.Columns(icol).ColumnName = DtEWayBillJson.Rows(0).Item(icol).ToString
                End If
            Next
            Dim Filedesc As String = "EWAY"
            Console.WriteLine("Creating Json for CSV " & Filedesc)
            ' The export goes through the same header stripping as the return sections, so it must
            ' follow the same first-row layout.
            Dim DtEWAY As DataTable = RemoveSummaryHeadings(ConvertToDt(EWayFile, ","))
            GrandJson = GrandJson & EWAYJSONGenerator(DtEWAY, DtUserField)

            Dim fInfo = OutputEwayFile
            ' File.Create overwrites an existing file of that name. The bytes written are the
            ' UTF-8 encoding of the generated text.
            Dim fStream As FileStream = File.Create(fInfo)
            Dim strText As String = GrandJson
            Dim encoding As New System.Text.UTF8Encoding(True)
            Dim dataAsByteArray() As Byte = encoding.GetBytes(strText)
            fStream.Write(dataAsByteArray, 0, dataAsByteArray.Length)
            fStream.Close()
            MsgBox("Json Sucessfully Created In " & OutputEwayFile & "")
        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for the sales return. Enddate must start with four year digits followed by two
    ''' month digits, and gstin is copied into the header and passed to several generators.
    ''' </summary>
    Public Sub GSTR1_To_Json(ByVal CSVFolder As String, ByVal OutPutFolder As String, ByVal Enddate As String, ByVal gstin As String)

        Try
            Dim GrandJson As String = ""

            Dim fpyr As String = Mid(Enddate, 1, 4)
            Dim fpmon As String = Mid(Enddate, 5, 2)
            Dim fp As String
            ' The tax period is month then year, so an Enddate beginning yyyyMM gives fp as
            ' MMyyyy.
            fp = fpmon & fpyr & ""

            DtJSONControl = ConvertToDt("Csv2Json.csv", ",")
            For icol As Integer = 0 To DtJSONControl.Columns.Count - 1
                If Not IsDBNull(DtJSONControl.Rows(0).Item(icol)) Then
                    DtJSONControl.Columns(icol).ColumnName = DtJSONControl.Rows(0).Item(icol).ToString
                End If
            Next

            Dim CsvFileNames As List(Of String) = New List(Of String)
            CsvFileNames.Clear()
            ' This order sets the order of sections in the output. Every name has a Case below, so
            ' all of these files are read, and a missing one ends the process inside ConvertToDt.
            Dim Json() As String = {"B2B", "B2BA", "B2CL", "B2CLA", "B2CS", "B2CSA", "CDNR", "CDNRA", "CDNUR", "CDURA", "EXP", "EXPA", "AT", "ATA", "ATADJ", "AADJA", "EXEMP", "HSN", "DOCS"}
            For iFile As Integer = 0 To Json.Count - 1
                ' Each path is the folder, the section name and the month, for example B2B_03.csv
                ' for month "03".
                Dim CsvFileName As String = CSVFolder.Trim & Path.DirectorySeparatorChar & Trim(Json(iFile)) & "_" & fpmon & ".csv"
                CsvFileNames.Add(CsvFileName)

            Next

            ' Json and CsvFileNames were filled in the same order, so the same index gives a
            ' section's name and its path.
            For iFile As Integer = 0 To CsvFileNames.Count - 1

                Select Case UCase(Json(iFile).Trim)
                    Case "B2B"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtB2B As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim b2bJson As String = ""
                        b2bJson = b2bJson + B2BJSONGenerator(DtB2B, gstin)
                        ' An empty fragment is skipped so that no bare ", " separator enters the
                        ' output. Each kept fragment is followed by ", ".
                        If b2bJson = "" Then
                        Else
                            GrandJson = GrandJson & b2bJson & ", "
                        End If

                    Case "B2BA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtB2Ba As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim b2baJson As String = ""
                        b2baJson = b2baJson + B2BAJSONGenerator(DtB2Ba, gstin)
                        If b2baJson = "" Then
                        Else
                            GrandJson = GrandJson & b2baJson & ", "
                        End If


                    Case "B2CL"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim Dtb2cl As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim B2clJson As String = ""
                        B2clJson = B2clJson + B2clJSONGenerator(Dtb2cl)
                        If B2clJson = "" Then
                        Else
                            GrandJson = GrandJson & B2clJson & ", "
                        End If

                    Case "B2CLA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim Dtb2cla As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim B2claJson As String = ""
                        B2claJson = B2claJson + B2claJSONGenerator(Dtb2cla)
                        If B2claJson = "" Then
                        Else
                            GrandJson = GrandJson & B2claJson & ", "
                        End If
                    Case "B2CS"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim Dtb2cs As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim B2csJson As String = ""
                        B2csJson = B2csJson + B2csJSONGenerator(Dtb2cs, gstin)
                        If B2csJson = "" Then
                        Else
                            GrandJson = GrandJson & B2csJson & ", "
                        End If

                    Case "B2CSA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim Dtb2csa As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim B2csaJson As String = ""
                        B2csaJson = B2csaJson + B2csaJSONGenerator(Dtb2csa, gstin)
                        If B2csaJson = "" Then
                        Else
                            GrandJson = GrandJson & B2csaJson & ", "
                        End If

                    Case "CDNR"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtCdnr As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))

                        Dim CdnrJson As String = ""
                        CdnrJson = CdnrJson + CdnrJSONGenerator(DtCdnr, gstin)
                        If CdnrJson = "" Then
                        Else
                            GrandJson = GrandJson & CdnrJson & ", "
                        End If

                    Case "CDNRA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtCdnra As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))

                        Dim CdnraJson As String = ""
                        CdnraJson = CdnraJson + CdnraJSONGenerator(DtCdnra)
                        If CdnraJson = "" Then
                        Else
                            GrandJson = GrandJson & CdnraJson & ", "
                        End If

                    Case "CDNUR"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtCdnur As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim CdnurJson As String = ""
                        CdnurJson = CdnurJson + CdnurJSONGenerator(DtCdnur)
                        If CdnurJson = "" Then
                        Else
                            GrandJson = GrandJson & CdnurJson & ", "
                        End If

                    Case "CDURA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim Dtcdura As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim CduraJson As String = ""
                        CduraJson = CduraJson + CdnuraJSONGenerator(Dtcdura)
                        If CduraJson = "" Then
                        Else
                            GrandJson = GrandJson & CduraJson & ", "
                        End If

                    Case "EXP"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtExp As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim ExpJson As String = ""
                        ExpJson = ExpJson + ExpJSONGenerator(DtExp)
                        If ExpJson = "" Then
                        Else
                            GrandJson = GrandJson & ExpJson & ", "
                        End If

                    Case "EXPA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtExpa As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim ExpaJson As String = ""
                        ExpaJson = ExpaJson + ExpaJSONGenerator(DtExpa)
                        If ExpaJson = "" Then
                        Else
                            GrandJson = GrandJson & ExpaJson & ", "
                        End If
                    Case "AT"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtAt As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim AtJson As String = ""
                        AtJson = AtJson + AtJSONGenerator(DtAt, gstin)
                        If AtJson = "" Then
                        Else
                            GrandJson = GrandJson & AtJson & ", "
                        End If
                    Case "ATA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtAta As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim AtaJson As String = ""
                        AtaJson = AtaJson + AtaJSONGenerator(DtAta, gstin)
                        If AtaJson = "" Then
                        Else
                            GrandJson = GrandJson & AtaJson & ", "
                        End If
                    Case "ATADJ"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtTxpd As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim TxpdJson As String = ""
                        TxpdJson = TxpdJson + TxpdJSONGenerator(DtTxpd, gstin)
                        If TxpdJson = "" Then
                        Else
                            GrandJson = GrandJson & TxpdJson & ", "
                        End If

                    Case "AADJA"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtTxpda As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim TxpdaJson As String = ""
                        TxpdaJson = TxpdaJson + TxpdaJSONGenerator(DtTxpda, gstin)
                        If TxpdaJson = "" Then
                        Else
                            GrandJson = GrandJson & TxpdaJson & ", "
                        End If
                    Case "EXEMP"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim DtExemp As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim ExempJson As String = ""
                        ExempJson = ExempJSONGenerator(DtExemp)
                        If ExempJson = "" Then
                        Else
                            GrandJson = GrandJson & ExempJson & ", "
                        End If

                    Case "HSN"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim dthsn As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim HsnJson As String = ""
                        HsnJson = HsnJSONGenerator(dthsn, gstin)
                        If HsnJson = "" Then
                        Else
                            GrandJson = GrandJson & HsnJson & ", "
                        End If

                    Case "DOCS"
                        Console.WriteLine("Creating Json for CSV " & CsvFileNames(iFile))
                        Dim Dtdocs As DataTable = RemoveSummaryHeadings(ConvertToDt(CsvFileNames(iFile), ","))
                        Dim DocsJson As String = ""
                        DocsJson = DocsJson + DocsJSONGenerator(Dtdocs)
                        If DocsJson = "" Then
                        Else
                            GrandJson = GrandJson & DocsJson & ", "
                        End If

                End Select
            Next
            ' In Visual Basic a string compared with Nothing is compared as "", so the trim runs
            ' only when at least one fragment was added.
            If (GrandJson) <> Nothing Then
                ' Removes the trailing ", " left after the last fragment, so "a, b, " becomes "a,
                ' b".
                GrandJson = GrandJson.Remove(GrandJson.Length - 2)
            End If
            ' Values go into the header as they are, and the hash field is given the literal text
            ' "hash". The joined fragments follow inside the same braces.
            GrandJson = "{" & AddDoubleQuotesTostr("gstin") & ":" & AddDoubleQuotesTostr(gstin) & "," & AddDoubleQuotesTostr("fp") & ":" & AddDoubleQuotesTostr(fp) & "," & AddDoubleQuotesTostr("version") & ":" & AddDoubleQuotesTostr("GST2.4.2") & "," & AddDoubleQuotesTostr("hash") & ":" & AddDoubleQuotesTostr("hash") & "," & GrandJson & "}"
            ' The output name carries the tax period, so a second run for the same period replaces
            ' the earlier file.
            Dim OutputGstr1Json As String = OutPutFolder & Path.DirectorySeparatorChar & "Gstr1_" & fp & ".json"

            Dim fInfo = OutputGstr1Json
            Dim fStream As FileStream = File.Create(fInfo)
            Dim strText As String = GrandJson
            Dim encoding As New System.Text.UTF8Encoding(True)
            Dim dataAsByteArray() As Byte = encoding.GetBytes(strText)
            fStream.Write(dataAsByteArray, 0, dataAsByteArray.Length)
            fStream.Close()
            MsgBox("Json Sucessfully Created In " & OutputGstr1Json & "")

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")
        End Try
    End Sub


    ''' <summary>
    ''' Str1 is placed between quotes exactly as given, with no escaping of quotes or backslashes
    ''' inside it.
    ''' </summary>
    Public Function AddDoubleQuotesTostr(ByVal Str1 As String) As String
        Return """" & Str1 & """"
    End Function

    ''' <summary>
    ''' Returns the distinct non-empty values of one column in first-seen order, so values A, B, A
    ''' give [A, B]. The duplicate check is a linear search of the list.
    ''' </summary>
    Public Function GetUniquevaluelist(ByVal dt1 As DataTable, ByVal uniquevalue As String, ByVal CsvFileName As String) As List(Of String)
        Dim Ulist As List(Of String) = New List(Of String)
        Try
            For iRow As Integer = 0 To dt1.Rows.Count - 1

                Dim strvalue As String = ConvertToString(dt1.Rows(iRow).Item(uniquevalue))
                ' An empty value ends the process after naming the file, the column and the row's
                ' seqno, so dt1 must have a seqno column. A missing column throws into the catch,
                ' and the list found so far is returned.
                If strvalue = "" Then
                    MsgBox("In Csv " & CsvFileName & " file, " & uniquevalue & " cannot be empty in row no. " & dt1.Rows(iRow).Item("seqno") & " Please check file again.")
                    End
                End If
                If Ulist.IndexOf(strvalue) < 0 Then
                    Ulist.Add(strvalue)
                End If
            Next

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " & ex.Message & " )" & vbCrLf & vbCrLf & "STACK_TRACE  (" & ex.StackTrace.ToString & " )")

        End Try
        Return Ulist
    End Function

End Class
