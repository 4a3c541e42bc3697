' Converts one row of the goods-movement permit sheet into a single JSON fragment of the form
' "name":value, for one column at a time. It looks the column up in a mapping table that supplies
' the JSON field name, a method letter and a data type. Method "A" reads the CSV cell of the same
' name, runs checks for that column and may rewrite the value, then writes it quoted or bare
' according to the data type. Method "C" builds the value itself from several cells, from code
' tables or from totals. Rows that GetSameRow groups with the current one are summed, compared or
' validated together, and the user's GSTIN, role and state are read from the first row of the
' user-fields table. Every failed check shows a message and then stops the whole program with End,
' so a returned fragment means the row passed every check on its path.
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Partial Public Class JSONClass

    ''' <summary>
    ''' Returns one fragment ending in a comma, so the fragments for all columns can be concatenated
    ''' in order. DtCSV is the row being converted and dtEway is the whole sheet that GetSameRow
    ''' searches. dtUserFields supplies GSTIN, TaxOrTrans and State from its first row. Of the two
    ''' index parameters, only rowindex1 is read, and only by the incremental field. The result is
    ''' "" when the column has no mapping row, its method cell is null, or the method or data type
    ''' is not handled.
    ''' </summary>
    Function getJsonValuePairEWAY(Csvcolname As String, DtjsonStruc As DataTable, DtCSV As DataRow, rowindex As Integer, rowindex1 As Integer, dtUserFields As DataTable, dtEway As DataTable) As String
        ' The column name is embedded in a quoted filter expression. Only the first matching
        ' mapping row is read below, so any duplicate mappings for the same column have no effect.
        Dim structRows() = DtjsonStruc.[Select]("csvcolname ='" & Csvcolname & "'")
        Dim jsonpair As String = ""
        ' An unmapped column skips all checks and returns "", so a CSV column with no mapping row
        ' is never validated here.
        If structRows.Count > 0 Then
            If Not IsDBNull(structRows(0)("method")) Then
                Dim method As Object
                method = structRows(0)("method")
                ' method is typed Object, so each Case string is compared through late binding.
                ' "A" and "C" are the two values handled; any other letter falls through and
                ' leaves jsonpair empty.
                Select Case method


                    ' Method "A" starts from the trimmed text of the same-named cell. The inner
                    ' Select then validates or replaces that value for known columns, and the
                    ' datatype1 step after it decides the output form. Columns with no Case of
                    ' their own pass through with only the trim applied.
                    Case "A"
                        Dim valuefromcsv As String
                        ' A DBNull cell is passed to ConvertToString, and the result is trimmed.
                        ' Several Cases below then overwrite valuefromcsv with the untrimmed cell
                        ' or with a computed total.
                        valuefromcsv = ConvertToString(DtCSV(Csvcolname)).Trim
                        Select Case Csvcolname
                            Case "DocDate"
                                ' The date text is reformatted by DateConvEWAY before anything is
                                ' emitted. An empty DocDate cell then ends the run, so every
                                ' emitted permit carries a document date.
                                valuefromcsv = DateConvEWAY(valuefromcsv)
                                If IsDBNull(DtCSV("DocDate")) Then
                                    MsgBox("In Csv EWAY file,DocDate cannot be empty in Row No. " & DtCSV("seqno") & " Please check file again.")
                                    End
                                End If

                            Case "TransDate"
                                valuefromcsv = DateConvEWAY(valuefromcsv)
                                ' Transport date and document number become mandatory only for
                                ' rail, ship or air. With TransMode "Air" and an empty TransDate
                                ' the run ends, while TransMode "Road" or an empty mode lets both
                                ' stay blank.
                                If IsDBNull(DtCSV("TransDate")) Or IsDBNull(DtCSV("TransDocNo")) Then
                                    If Not IsDBNull(DtCSV("TransMode")) Then
                                        If LCase(DtCSV("TransMode")) = "rail" Or LCase(DtCSV("TransMode")) = "ship" Or LCase(DtCSV("TransMode")) = "air" Then
                                            MsgBox("If Trans Mode is Rail/Ship/Air then TransDate and TransDocNo cannot be empty, Please enter TransDocNo. and TransDate in Csv EWAY file in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                End If
                            Case "TransDocNo"
                                ' transdocno starts empty, so a blank cell that passes the mode
                                ' test is emitted as "" rather than as the trimmed raw value.
                                Dim transdocno As String = ""
                                If IsDBNull(DtCSV("TransDocNo")) Then
                                    If Not IsDBNull(DtCSV("TransMode")) Then
                                        If LCase(DtCSV("TransMode")) = "rail" Or LCase(DtCSV("TransMode")) = "ship" Or LCase(DtCSV("TransMode")) = "air" Then
                                            MsgBox("If Trans Mode is Rail/Ship/Air then TransDocNo cannot be empty, Please enter TransDocNo in Csv EWAY file in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                Else
                                    transdocno = DtCSV("TransDocNo")
                                    ' The character class rejects ! $ % ^ * [ ] ( ) _ + = : , @ #
                                    ' & backslash and apostrophe. Letters, digits, spaces, hyphen,
                                    ' slash and dot pass, so "TR/24-01.A" is accepted and "TR#1"
                                    ' ends the run.
                                    If System.Text.RegularExpressions.Regex.IsMatch(transdocno, "[!$%^*\[\]()_+=::,@#&\\^']") Then
                                        MsgBox("Special Characters(except - / .) are not allowed in Trans DocNo in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = transdocno
                            Case "VehicleNo"
                                ' Road transport needs at least one of VehicleNo or TransID. Other
                                ' modes, or an empty mode, accept both as blank. This Case only
                                ' checks and leaves the trimmed cell as the value.
                                If IsDBNull(DtCSV("VehicleNo")) And IsDBNull(DtCSV("TransID")) Then
                                    If Not IsDBNull(DtCSV("TransMode")) Then
                                        If LCase(DtCSV("TransMode")) = "road" Then
                                            MsgBox("If Trans Mode is Road then VehicleNo or TransID cannot be empty in Csv EWAY file in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                End If
                            Case "DocNo"
                                ' DocNo is mandatory and follows the same character rule as
                                ' TransDocNo. After the checks, the untrimmed cell replaces the
                                ' trimmed text from the top of the method.
                                If IsDBNull(DtCSV("DocNo")) Then
                                    MsgBox("In eway csv file, DocNo cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                ElseIf System.Text.RegularExpressions.Regex.IsMatch(DtCSV("DocNo"), "[!$%^*\[\]()_+=::,@#&\\^']") Then
                                    MsgBox("Special Characters(except - / .) are not allowed in DocNo in row no " & DtCSV("seqno") & "")
                                    End
                                End If
                                valuefromcsv = DtCSV("DocNo")
                            ' The emitted value is the total assessable value of all rows
                            ' GetSameRow groups with this one. For example, a group with 100,
                            ' 250.50 and 49.50 gives 400.00. A one-row group uses this row's own
                            ' cell. If GetSameRow returns no rows, the trimmed cell is kept as it
                            ' is.
                            Case "AssessableValue"
                                If IsDBNull(DtCSV("AssessableValue")) Then
                                    MsgBox("In eWAY csv file, 'AssessableValue' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End
                                End If
                                Dim assessablevalue As New Decimal()
                                assessablevalue = 0
                                ' GetSameRow's row count picks the path in this and every later
                                ' grouped Case. One row means a standalone item, more than one
                                ' means the amounts of the whole group are combined, and zero rows
                                ' leaves valuefromcsv untouched.
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("AssessableValue")) Then
                                        assessablevalue = DtCSV("AssessableValue")
                                    End If
                                    valuefromcsv = assessablevalue.ToString
                                ElseIf ds.Rows.Count > 1 Then
                                    ' In a group every row must have an assessable value; the
                                    ' first empty one ends the run. The message reports that row
                                    ' as seqno plus its offset within the group.
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If IsDBNull(ds.Rows(i)("AssessableValue")) Then
                                            Dim newrowno As Integer = DtCSV("seqno") + i
                                            MsgBox("In eWAY csv file, 'AssessableValue' cannot be empty in row no. " & newrowno & "")
                                            End
                                        Else
                                            assessablevalue = assessablevalue + ds.Rows(i)("AssessableValue")
                                        End If

                                    Next
                                    valuefromcsv = assessablevalue.ToString
                                End If

                            ' Cess amounts of the group are summed, with empty cells counted as
                            ' zero. Unlike AssessableValue, no cell here is mandatory, so a group
                            ' with no cess at all emits 0.
                            Case "CESSAmount"
                                Dim CessAmount As New Decimal()
                                CessAmount = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("CESSAmount")) Then
                                        CessAmount = DtCSV("CESSAmount")
                                    End If
                                    ' The Decimal is assigned to a String variable, so the text
                                    ' comes from the runtime's default number-to-string conversion
                                    ' rather than from an explicit ToString call.
                                    valuefromcsv = CessAmount
                                ElseIf ds.Rows.Count > 1 Then
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If Not IsDBNull(ds.Rows(i)("CESSAmount")) Then
                                            CessAmount = CessAmount + ds.Rows(i)("CESSAmount")
                                        End If
                                    Next

                                    valuefromcsv = CessAmount
                                End If

                            ' CESSNonAdvolAmount follows the same rule as CESSAmount: a single row
                            ' gives its own value, a group gives the sum of its non-empty cells,
                            ' and empty cells count as 0.
                            Case "CESSNonAdvolAmount"
                                Dim CessNonAdvolAmount As New Decimal()
                                CessNonAdvolAmount = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("CESSNonAdvolAmount")) Then
                                        CessNonAdvolAmount = DtCSV("CESSNonAdvolAmount")
                                    End If
                                    valuefromcsv = CessNonAdvolAmount
                                ElseIf ds.Rows.Count > 1 Then
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If Not IsDBNull(ds.Rows(i)("CESSNonAdvolAmount")) Then
                                            CessNonAdvolAmount = CessNonAdvolAmount + ds.Rows(i)("CESSNonAdvolAmount")
                                        End If
                                    Next

                                    valuefromcsv = CessNonAdvolAmount
                                End If
                            ' Others is not summed. Every row of a group must carry the same
                            ' amount as the first row, and that one amount is emitted. With 50 and
                            ' 50 the value is 50, while a second row of 60 ends the run at that
                            ' row's number.
                            Case "Others"
                                Dim Others As New Decimal()
                                Others = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("Others")) Then
                                        Others = DtCSV("Others")
                                    End If
                                    valuefromcsv = Others
                                ElseIf ds.Rows.Count > 1 Then
                                    ' An empty first row leaves Others at 0, so in that case any
                                    ' later non-empty cell other than zero is reported as invalid.
                                    If Not IsDBNull(ds.Rows(0)("Others")) Then
                                        Others = ds.Rows(0)("Others")
                                    End If

                                    For i As Integer = 1 To ds.Rows.Count - 1
                                        Dim newrowno As Integer
                                        newrowno = DtCSV("seqno") + i
                                        If Not IsDBNull(ds.Rows(i)("Others")) Then
                                            If Others <> ds.Rows(i)("Others") Then
                                                MsgBox("In eWAY csv file, 'Others' has Invalid Data in row no. " & newrowno & "")
                                                End
                                            End If
                                        End If
                                    Next
                                    valuefromcsv = Others
                                End If

                            ' IGST, CGST and SGST amounts each follow the cess rule: a single row
                            ' gives its own value, a group gives the sum of its non-empty cells,
                            ' and empty cells count as zero.
                            Case "IGSTAmount"
                                Dim IGSTAmount As New Decimal()
                                IGSTAmount = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("IGSTAmount")) Then
                                        IGSTAmount = DtCSV("IGSTAmount")
                                    End If
                                    valuefromcsv = IGSTAmount
                                ElseIf ds.Rows.Count > 1 Then
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If Not IsDBNull(ds.Rows(i)("IGSTAmount")) Then
                                            IGSTAmount = IGSTAmount + ds.Rows(i)("IGSTAmount")
                                        End If
                                    Next
                                    valuefromcsv = IGSTAmount
                                End If

                            Case "CGSTAmount"
                                Dim CGSTAmount As New Decimal()
                                CGSTAmount = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("CGSTAmount")) Then
                                        CGSTAmount = DtCSV("CGSTAmount")
                                    End If
                                    valuefromcsv = CGSTAmount.ToString
                                ElseIf ds.Rows.Count > 1 Then
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If Not IsDBNull(ds.Rows(i)("CGSTAmount")) Then
                                            CGSTAmount = CGSTAmount + ds.Rows(i)("CGSTAmount")
                                        End If
                                    Next
                                    valuefromcsv = CGSTAmount.ToString
                                End If
                            Case "SGSTAmount"
                                Dim SGSTAmount As New Decimal()
                                SGSTAmount = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("SGSTAmount")) Then
                                        SGSTAmount = DtCSV("SGSTAmount")
                                    End If
                                    valuefromcsv = SGSTAmount
                                ElseIf ds.Rows.Count > 1 Then
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If Not IsDBNull(ds.Rows(i)("SGSTAmount")) Then
                                            SGSTAmount = SGSTAmount + ds.Rows(i)("SGSTAmount")
                                        End If
                                    Next
                                    valuefromcsv = SGSTAmount.ToString
                                End If

                            Case "Unit"
                                'The value must be one of the UQC options.
                                If IsDBNull(DtCSV("Unit")) Then
                                    valuefromcsv = ""
                                End If
                                ' GetUQCUnit receives the cell's text (empty for DBNull), and its
                                ' result replaces any earlier assignment, so the emitted unit
                                ' always comes from that lookup.
                                valuefromcsv = GetUQCUnit(DtCSV("Unit").ToString)

                            Case "Qty"
                                ' An empty quantity becomes "0"; a filled cell keeps its trimmed
                                ' text from the top of the method.
                                If IsDBNull(DtCSV("QTY")) Then
                                    valuefromcsv = "0"
                                End If

                            Case "TransID"

                                ' A filled TransID must pass validateGSTIN. When the user's role
                                ' is transporter, the ID must also equal the user's own GSTIN,
                                ' compared as plain text.
                                If Not IsDBNull(DtCSV("TransID")) Then
                                    If Not validateGSTIN(DtCSV("TransID").ToString) Then
                                        MsgBox("In eway csv file, TransID is invalid in row no " & DtCSV("seqno"))
                                        End
                                    End If
                                End If

                                If Not IsDBNull(DtCSV("TransID")) Then
                                    If LCase(dtUserFields.Rows(0)("TaxOrTrans")) = "transporter" Then
                                        If DtCSV("TransID").ToString <> dtUserFields.Rows(0)("GSTIN").ToString Then
                                            MsgBox("Your Trans ID should match with the GSTIN/Transporter ID in Row No. " & DtCSV("seqno") & "")
                                            End
                                        End If

                                    End If
                                End If

                                ' For road mode with neither TransID nor VehicleNo, this message
                                ' is shown without End. Processing therefore continues and the
                                ' trimmed TransID cell is still emitted.
                                If Not IsDBNull(DtCSV("TransMode")) Then
                                    If LCase(DtCSV("TransMode")) = "road" Then
                                        If IsDBNull(DtCSV("TransID")) And IsDBNull(DtCSV("VehicleNo")) Then
                                            MsgBox("In EWAY CSV file, please enter either TransID or Vehicle No. in row no. " & DtCSV("seqno") & "")

                                        End If
                                    End If
                                End If

                            Case "To_OtherPartyName"
                                If Not IsDBNull(DtCSV("To_OtherPartyName")) Then
                                    ' Party names use the stricter class that also rejects @, #
                                    ' and &. An empty name produces "".
                                    If System.Text.RegularExpressions.Regex.IsMatch(DtCSV("To_OtherPartyName"), "[!$%^*\[\]()_+=::,@#&\\^']") Then
                                        MsgBox("Special Characters(except / - .) are not allowed in To_OtherPartyName in row no " & DtCSV("seqno") & "")
                                        End
                                    End If

                                End If
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("To_OtherPartyName")) Then
                                    str = DtCSV("To_OtherPartyName")
                                End If
                                valuefromcsv = str
                            ' The same character rule applies to the consignor's name as to the
                            ' consignee's name. An empty name produces "" and a filled name is
                            ' emitted untrimmed.
                            Case "From_OtherPartyName"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("From_OtherPartyName")) Then
                                    str = DtCSV("From_OtherPartyName")
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,@#&\\^']") Then
                                        MsgBox("Special Characters(except / - .) are not allowed in From_OtherPartyName in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str

                            Case "From_Address1"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("From_Address1")) Then
                                    str = DtCSV("From_Address1")
                                    ' Addresses use a narrower class that leaves out @, # and &.
                                    ' So "12 & 14, Main Rd" fails on the comma, while "12 & 14
                                    ' Main Rd" passes. An empty address produces "".
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                        MsgBox("Special Characters(except @ # - / & .) are not allowed in From_Address1 in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str
                            ' From_Address2 is checked exactly like From_Address1 and emitted
                            ' untrimmed, or as "" when the cell is empty.
                            Case "From_Address2"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("From_Address2")) Then
                                    str = DtCSV("From_Address2")
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                        MsgBox("Special Characters(except @ # - / & .) are not allowed in From_Address2 in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str

                            Case "From_Place"
                                ' An empty place produces "". A filled place is only checked
                                ' against the address character class and keeps its trimmed text.
                                If IsDBNull(DtCSV("From_Place")) Then
                                    valuefromcsv = ""

                                ElseIf System.Text.RegularExpressions.Regex.IsMatch(DtCSV("From_Place"), "[!$%^*\[\]()_+=::,\\^']") Then

                                    MsgBox("Special Characters(except @ # - / & .) are not allowed in From_Place in row no " & DtCSV("seqno") & "")
                                    End
                                End If

                            Case "From_PinCode"
                                ' The PIN code is mandatory, and only its trimmed length is
                                ' tested. So "560001" passes and "56001" fails. The trimmed cell
                                ' is emitted unchanged.
                                If IsDBNull(DtCSV("From_PinCode")) Then
                                    MsgBox("In eWAY csv file, 'From_PinCode' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End

                                Else
                                    If DtCSV("From_PinCode").Trim.Length <> 6 Then
                                        MsgBox("In eWAY csv file, 'From_PinCode' is not valid in row no. " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                            Case "To_Place"
                                If IsDBNull(DtCSV("To_Place")) Then
                                    valuefromcsv = ""

                                ElseIf System.Text.RegularExpressions.Regex.IsMatch(DtCSV("To_Place"), "[!$%^*\[\]()_+=::,\\^']") Then

                                    MsgBox("Special Characters(except @ # - / & .) are not allowed in To_Place in row no " & DtCSV("seqno") & "")
                                    End
                                End If

                            ' To_PinCode follows the same rule as From_PinCode: the cell is
                            ' mandatory and its trimmed length must be exactly 6.
                            Case "To_PinCode"
                                If IsDBNull(DtCSV("To_PinCode")) Then
                                    MsgBox("In eWAY csv file, 'To_PinCode' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End

                                Else
                                    If DtCSV("To_PinCode").Trim.Length <> 6 Then
                                        MsgBox("In eWAY csv file, 'To_PinCode' is not valid in row no. " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                            ' Product, TransName and Description all follow the address character
                            ' rule below. An empty cell produces "", and a filled one is emitted
                            ' untrimmed once it passes.
                            Case "Product"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("Product")) Then
                                    str = DtCSV("Product")
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                        MsgBox("Special Characters(except @ # - / & .) are not allowed in Product in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str
                            Case "TransName"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("TransName")) Then
                                    str = DtCSV("TransName")
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                        MsgBox("Special Characters(except @ # - / & .) are not allowed in Trans Name in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str
                            Case "Description"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("Description")) Then
                                    str = DtCSV("Description")
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                        MsgBox("Special Characters(except @ # - / & .) are not allowed in Description in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str
                            ' Distance is mandatory and may be at most 4000. In a group the first
                            ' row's distance is used, and every other row must equal it exactly.
                            ' For example, 120 and 120 emits 120, while 120 and 125 ends the run
                            ' at the second row.
                            Case "Distance(Km)"
                                Dim distance As New Decimal()
                                distance = 0
                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If IsDBNull(DtCSV("Distance(Km)")) Then
                                        MsgBox("In eWAY csv file, 'Distance' cannot be empty in row no. " & DtCSV("seqno") & "")
                                        End
                                    Else
                                        distance = DtCSV("Distance(Km)")
                                        If distance > 4000 Then
                                            MsgBox("In eWAY csv file, 'Distance' cannot be greater than 4000 km in row no. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                    valuefromcsv = distance
                                ElseIf ds.Rows.Count > 1 Then
                                    ' For a group the emptiness and the 4000 limit are tested on
                                    ' the group's first row. The message still reports the current
                                    ' row's seqno.
                                    If IsDBNull(ds.Rows(0)("Distance(Km)")) Then
                                        MsgBox("In eWAY csv file, 'Distance' cannot be empty in row no. " & DtCSV("seqno") & "")
                                        End
                                    Else
                                        distance = ds.Rows(0)("Distance(Km)")
                                        If distance > 4000 Then
                                            MsgBox("In eWAY csv file, 'Distance' cannot be greater than 4000 km in row no. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                    ' The comparison is exact on the Decimal values, so 120 and
                                    ' 120.0 match but 120 and 120.5 do not.
                                    For i As Integer = 1 To ds.Rows.Count - 1
                                        Dim newrowno As Integer = DtCSV("seqno") + i
                                        If IsDBNull(ds.Rows(i)("Distance(Km)")) Then
                                            MsgBox("In eWAY csv file, 'Distance' cannot be empty in row no. " & newrowno & "")
                                            End
                                        Else
                                            If distance <> ds.Rows(i)("Distance(Km)") Then
                                                MsgBox("In eWAY csv file, 'Distance' has Invalid Data in row no. " & newrowno & "")
                                                End
                                            End If
                                        End If
                                    Next
                                    valuefromcsv = distance
                                End If
                            Case "To_Address1"
                                Dim str As String = ""
                                If Not IsDBNull(DtCSV("To_Address1")) Then
                                    str = DtCSV("To_Address1")
                                    If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                        MsgBox("Special Characters(except @ # - / & .) are not allowed in To_Address1 in row no " & DtCSV("seqno") & "")
                                        End
                                    End If
                                End If
                                valuefromcsv = str
                            Case "To_Address2"
                                Dim str As String = ""

                                ' The whole block runs only when To_Address2 is filled. An empty
                                ' To_Address2 keeps the trimmed-cell value from the top of the
                                ' method.
                                If Not IsDBNull(DtCSV("To_Address2")) Then
                                    If LCase(DtCSV("SupplyType")) = "inward" Then
                                        ' For an inward supply filed by a taxpayer, the value
                                        ' emitted is From_Address2, or "" when that cell is empty,
                                        ' with no character check. In all other cases To_Address2
                                        ' itself is checked and emitted.
                                        If LCase(dtUserFields.Rows(0)("TaxOrTrans")).ToString.ToLower = "taxpayer" Then
                                            If Not IsDBNull(DtCSV("From_Address2")) Then
                                                str = DtCSV("From_Address2")
                                            End If
                                            valuefromcsv = str
                                        Else
                                            If Not IsDBNull(DtCSV("To_Address2")) Then
                                                str = DtCSV("To_Address2")
                                                If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                                    MsgBox("Special Characters(except @ # - / & .) are not allowed in To_Address2 in row no " & DtCSV("seqno") & "")
                                                    End
                                                End If
                                            End If
                                            valuefromcsv = str
                                        End If
                                    Else
                                        If Not IsDBNull(DtCSV("To_Address2")) Then
                                            str = DtCSV("To_Address2")
                                            If System.Text.RegularExpressions.Regex.IsMatch(str, "[!$%^*\[\]()_+=::,\\^']") Then
                                                MsgBox("Special Characters(except @ # - / & .) are not allowed in To_Address2 in row no " & DtCSV("seqno") & "")
                                                End
                                            End If
                                        End If
                                        valuefromcsv = str
                                    End If

                                End If
                            Case "From_GSTIN"
                                ' From_GSTIN is mandatory. The literal URP, in any letter case, is
                                ' accepted in place of a GSTIN; every other value must pass
                                ' validateGSTIN.
                                If IsDBNull(DtCSV("From_GSTIN")) Then
                                    MsgBox("In eWAY csv file, 'From_GSTIN' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End
                                End If
                                Dim urp As Boolean = validateGSTIN(DtCSV("From_GSTIN").ToString)
                                Dim truep As Boolean

                                If LCase(DtCSV("From_GSTIN")) <> "urp" Then
                                    If urp = False Then

                                        MsgBox("In EWAY csv file, From_GSTIN is invalid in row no " & DtCSV("seqno"))
                                        End
                                    End If
                                End If
                                ' truep records whether From_GSTIN is the user's own GSTIN
                                ' according to CompareTwoGSTIN. The rules below use it to require
                                ' the user as consignor or to forbid it.
                                truep = CompareTwoGSTIN(DtCSV("From_GSTIN").ToString, dtUserFields.Rows(0)("GSTIN").ToString)

                                ' Role rules apply only to taxpayers. Outward supplies must be
                                ' sent from the user's GSTIN, and inward supplies are judged by
                                ' SubType. For example, an inward "import" needs URP, while inward
                                ' "for own use" needs the user's own GSTIN.
                                If LCase(dtUserFields.Rows(0)("TaxOrTrans")) = "taxpayer" Then

                                    If LCase(DtCSV("SupplyType")) = "outward" Then
                                        If truep = False Then
                                            MsgBox("Taxpayer's  GSTIN must be same as From_GSTIN in case of 'OutWard' SupplyType in row no. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Else
                                        If LCase(DtCSV("SupplyType")) = "inward" Then
                                            Select Case LCase(DtCSV("SubType"))
                                                ' supply, job work return and sales return accept
                                                ' URP or any GSTIN other than the user's. An inward
                                                ' supply of this kind therefore cannot name the user
                                                ' as its sender.
                                                Case "supply", "job work return", "sales return"

                                                    If LCase(DtCSV("From_GSTIN").ToString) = "urp" Then
                                                    Else
                                                        If truep = True Then
                                                            MsgBox("In eway csv file,'From_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                            End
                                                        End If
                                                    End If
                                                ' An import must come from URP. Any GSTIN, even a
                                                ' valid one, ends the run.
                                                Case "import"
                                                    If LCase(DtCSV("From_GSTIN").ToString) <> "urp" Then
                                                        MsgBox("In eway csv file,'From_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                        End
                                                    End If
                                                Case "skd/ckd/lots"
                                                    ' For skd/ckd/lots the allowed sender depends on
                                                    ' DocType. A bill of entry needs URP, the three
                                                    ' invoice-like types accept URP or any GSTIN but the
                                                    ' user's, and other document types add no rule here.
                                                    Select Case LCase(DtCSV("DocType"))
                                                        Case "bill of entry"
                                                            If LCase(DtCSV("From_GSTIN").ToString) <> "urp" Then
                                                                MsgBox("In eway csv file,'From_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                                End
                                                            End If
                                                        Case "bill of supply", "delivery challan", "tax invoice"
                                                            If LCase(DtCSV("From_GSTIN").ToString) <> "urp" Then

                                                                If truep = True Then
                                                                    MsgBox("In eway csv file,'From_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                                    End
                                                                End If
                                                            End If
                                                    End Select
                                                ' exhibition or fairs and for own use must come from
                                                ' the user's own GSTIN. others must name a real
                                                ' GSTIN rather than URP.
                                                Case "exhibition or fairs", "for own use"
                                                    If truep = False Then
                                                        MsgBox("In eway csv file,'From_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                        End
                                                    End If
                                                Case "others"
                                                    If LCase(DtCSV("From_GSTIN").ToString) = "urp" Then

                                                        MsgBox("In eway csv file,'From_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                        End
                                                    End If
                                            End Select

                                        End If
                                    End If
                                    ' valuefromcsv is reassigned only inside the taxpayer branch;
                                    ' for a transporter it keeps the trimmed cell. Only the
                                    ' lowercase text "urp" is rewritten to "URP", so "Urp" stays
                                    ' as written.
                                    valuefromcsv = DtCSV("From_GSTIN").ToString
                                    If valuefromcsv = "urp" Then
                                        valuefromcsv = "URP"
                                    End If
                                End If
                            Case "To_GSTIN"
                                If IsDBNull(DtCSV("To_GSTIN")) Then
                                    MsgBox("In eWAY csv file, 'To_GSTIN' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End
                                End If

                                ' To_GSTIN is validated the same way as From_GSTIN: URP in any
                                ' letter case is accepted, and every other value must pass
                                ' validateGSTIN.
                                If LCase(DtCSV("To_GSTIN")) <> "urp" Then
                                    If validateGSTIN(DtCSV("To_GSTIN").ToString) = False Then

                                        MsgBox("In EWAY csv file, To_GSTIN is invalid in row no " & DtCSV("seqno"))
                                        End
                                    End If
                                End If
                                Dim tclgstn As Boolean
                                ' tclgstn mirrors truep for the consignee. Inward supplies by a
                                ' taxpayer must be addressed to the user's own GSTIN, and outward
                                ' supplies are judged by SubType below.
                                tclgstn = CompareTwoGSTIN(DtCSV("To_GSTIN").ToString, dtUserFields.Rows(0)("GSTIN").ToString)
                                If LCase(dtUserFields.Rows(0)("TaxOrTrans")) = "taxpayer" Then
                                    If LCase(DtCSV("SupplyType")) = "inward" Then
                                        If tclgstn = False Then
                                            MsgBox("Taxpayer's GSTIN must be same as 'To_GSTIN' in case of 'Inward' SupplyType in row no. " & DtCSV("seqno") & "")
                                            End
                                        End If
                                    Else
                                        If LCase(DtCSV("SupplyType")) = "outward" Then
                                            Select Case LCase(DtCSV("SubType"))
                                                ' supply, job work and skd/ckd/lots accept URP or
                                                ' any GSTIN other than the user's own.
                                                Case "supply", "job work", "skd/ckd/lots"
                                                    If LCase(DtCSV("To_GSTIN").ToString) = "urp" Then
                                                    Else
                                                        If tclgstn = True Then
                                                            MsgBox("In eway csv file,'To_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                            End
                                                        End If
                                                    End If
                                                ' An export must go to URP. "recipient not known",
                                                ' "for own use", "exhibition or fairs" and "line
                                                ' sales" must go to the user's own GSTIN, and
                                                ' "others" must name a real GSTIN.
                                                Case "export"
                                                    If LCase(DtCSV("To_GSTIN").ToString) <> "urp" Then
                                                        MsgBox("In eway csv file,'To_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                        End
                                                    End If
                                                Case "recipient not known", "for own use", "exhibition or fairs", "line sales"
                                                    If tclgstn = False Then
                                                        MsgBox("In eway csv file,'To_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                        End
                                                    End If
                                                Case "others"
                                                    If LCase(DtCSV("To_GSTIN").ToString) = "urp" Then
                                                        MsgBox("In eway csv file,'To_GSTIN' is incorrect in row no. " & DtCSV("seqno") & "")
                                                        End
                                                    End If
                                            End Select
                                        End If
                                    End If
                                End If
                                ' Unlike From_GSTIN, the To_GSTIN text is emitted for both roles,
                                ' with only the lowercase "urp" rewritten to "URP".
                                valuefromcsv = DtCSV("To_GSTIN").ToString
                                If valuefromcsv = "urp" Then
                                    valuefromcsv = "URP"
                                End If
                            Case "To_State"
                                If IsDBNull(DtCSV("To_State")) Then
                                    MsgBox("In eWAY csv file, 'To_State' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End
                                End If
                                'When the user is a taxpayer:
                                '   the To_State code must match the state code of To_GSTIN.
                                '   For inward supply, the taxpayer's state code must match the To_State code.
                                '   When Sub Type is Export, To_State must be Other Countries.

                                If LCase(dtUserFields.Rows(0)("TaxOrTrans")) = "taxpayer" Then
                                    If LCase(DtCSV("To_GSTIN").ToString) <> "urp" Then
                                        ' CompareStateCodeWithGSTINCode receives the state name,
                                        ' the GSTIN and the tag "EWAY", and a False result ends
                                        ' the run. The test is skipped for URP, which carries no
                                        ' state.
                                        If CompareStateCodeWithGSTINCode(DtCSV("To_State").ToString, DtCSV("To_GSTIN").ToString, "EWAY") = False Then
                                            MsgBox("In eWAY csv file, 'To_GSTIN' State Code must be same as 'To_State' code in row no. " & DtCSV("seqno") & "")
                                            End

                                        End If
                                    End If

                                    If LCase(DtCSV("SupplyType")) = "inward" Then
                                        If Not CompareTwoStateCode(DtCSV("To_State").ToString, dtUserFields.Rows(0)("State")) Then
                                            MsgBox("Taxpayer's State code is not same as 'To_State' Code in case of Inward Supply type in row no." & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                    If LCase(DtCSV("SubType")) = "export" Then
                                        If LCase(DtCSV("To_State").ToString) <> "other countries" Then
                                            MsgBox("In case of Outward Supply,when Sub Type is Export then Bill To_State should be Other Countries in row no." & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                End If


                                ' GetStateCode turns the state name into code text. Codes 01 to 09
                                ' lose their leading zero so they are written as bare numbers:
                                ' "07" becomes "7", while "27" is not in the list and is kept.
                                ' Replace removes every zero, which here is only the leading one,
                                ' because each of these nine codes has just one zero.
                                Dim x As String = GetStateCode(DtCSV("To_State").ToString)
                                Select Case x
                                    Case "01", "02", "03", "04", "05", "06", "07", "08", "09"
                                        x = x.Replace("0", "")
                                End Select
                                valuefromcsv = x
                            Case "From_State"
                                'When the user is a taxpayer:
                                '   the From_State code must match the state code of From_GSTIN.
                                '   For outward supply, the taxpayer's state code must match the From_State code.
                                '   When Sub Type is Import, From_State must be Other Countries.


                                If IsDBNull(DtCSV("From_State")) Then
                                    MsgBox("In eWAY csv file, 'From_GSTIN' cannot be empty in row no. " & DtCSV("seqno") & "")
                                    End
                                End If


                                If LCase(dtUserFields.Rows(0)("TaxOrTrans")) = "taxpayer" Then
                                    If LCase(DtCSV("From_GSTIN").ToString) <> "urp" Then
                                        ' For a taxpayer, the state in a non-URP From_GSTIN must
                                        ' agree with From_State. An outward supply must also leave
                                        ' from the user's own state, and an import must come from
                                        ' "other countries".
                                        If CompareStateCodeWithGSTINCode(DtCSV("From_State").ToString, DtCSV("From_GSTIN").ToString, "EWAY") = False Then
                                            MsgBox("In eWAY csv file, 'From_GSTIN' State Code must be same as 'From_State' code in row no. " & DtCSV("seqno") & "")
                                            End

                                        End If
                                    End If
                                    If LCase(DtCSV("SupplyType")) = "outward" Then
                                        If Not CompareTwoStateCode(DtCSV("From_State").ToString, dtUserFields.Rows(0)("State")) Then
                                            ' The message names both the user's state and the
                                            ' row's From_State, so the two differing values are
                                            ' visible.
                                            MsgBox("Taxpayer's State code " & dtUserFields.Rows(0)("State").ToString & " is not same as 'From_State' Code " & DtCSV("From_State").ToString & " in case of outward Supply type in row no." & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If
                                    If LCase(DtCSV("SubType")) = "import" Then
                                        If LCase(DtCSV("From_State").ToString) <> "other countries" Then
                                            MsgBox("In case of Inward Supply,when Sub Type is Import then Bill From_State should be Other Countries in row no." & DtCSV("seqno") & "")
                                            End
                                        End If
                                    End If

                                End If


                                ' From_State is converted to its code the same way as To_State,
                                ' with the leading zero dropped for codes 01 to 09.
                                Dim x As String = GetStateCode(DtCSV("From_State").ToString)
                                Select Case x
                                    Case "01", "02", "03", "04", "05", "06", "07", "08", "09"
                                        x = x.Replace("0", "")
                                End Select
                                valuefromcsv = x

                        End Select
                        ' datatype1 decides the output form. With "string", valuefromcsv goes
                        ' through AddDoubleQuotesTostr just as the field name does. With "int", it
                        ' is appended as it stands, and an empty value becomes 0. Any other type
                        ' leaves jsonpair as "".
                        Select Case LCase(structRows(0)("datatype1").ToString.Trim)
                            Case "string"

                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(valuefromcsv) & ","

                                Exit Select
                            Case "int"
                                If String.IsNullOrEmpty(valuefromcsv) Then
                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":0,"

                                Else

                                    ' An int value is not checked to be numeric here, so whatever
                                    ' text the Cases above left, such as a trimmed Distance or a
                                    ' summed amount, is written directly after the colon.
                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & valuefromcsv & ","

                                End If
                                Exit Select
                        End Select

                    ' Method "C" builds each value itself and sets jsonpair directly, skipping the
                    ' datatype1 step. A column name not listed below returns "".
                    Case "C"
                        Select Case Csvcolname
                            Case "UserGSTIN"
                                ' The GSTIN comes from the user settings, not from the row. An
                                ' invalid user GSTIN therefore ends the run at the first row that
                                ' reaches this mapping.
                                If validateGSTIN(dtUserFields.Rows(0)("GSTIN").ToString) Then
                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(dtUserFields.Rows(0)("GSTIN")) & ","

                                Else
                                    MsgBox("Entered GSTIN is incomplete/invalid, Please enter valid GSTIN ")
                                    End
                                End If

                            Case "HSN2"
                                If IsDBNull(DtCSV("HSN")) Then
                                    MsgBox("In eway csv file, HSN cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                End If
                                ' Every apostrophe in the HSN is dropped and one leading zero
                                ' removed, with no length rule. For example, "'0401" becomes
                                ' "401". The result is written without quotes.
                                Dim hsn1 As String = DtCSV("HSN").ToString
                                Dim newhsn As String = ""
                                For i As Integer = 0 To hsn1.Count - 1
                                    If hsn1(i) <> "'" Then
                                        newhsn = newhsn & hsn1(i)
                                    End If

                                Next
                                If newhsn.StartsWith("0") Then
                                    newhsn = newhsn.Remove(0, 1)
                                End If

                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & newhsn & ","

                            Case "AssessableValue2"

                                If Not IsDBNull(DtCSV("AssessableValue")) Then
                                    DtCSV("AssessableValue").ToString()
                                Else
                                    MsgBox("In eway CSV file, Assessable Value can not be empty in row no. " & DtCSV("seqno") & "")
                                    End

                                End If
                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & DtCSV("AssessableValue").ToString() & ","


                            Case "HSN"
                                ' HSN is mandatory. For a single row, the cleaned code must be 4
                                ' or 8 characters long. For a group, every row must be filled and
                                ' valid, and the numerically largest cleaned code is emitted.
                                Dim HSN As New Decimal()
                                HSN = 0
                                Dim hsnout As String = ""

                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    If Not IsDBNull(DtCSV("HSN")) Then
                                        Dim hsn1 As String = DtCSV("HSN").ToString
                                        Dim newhsn As String = ""
                                        For i As Integer = 0 To hsn1.Count - 1
                                            If hsn1(i) <> "'" Then
                                                newhsn = newhsn & hsn1(i)
                                            End If

                                        Next
                                        ' Length is checked after the apostrophes are removed but
                                        ' before the zero is dropped. So "'04011000" counts as 8
                                        ' characters and is emitted as 4011000.
                                        If newhsn.Length = 4 Or newhsn.Length = 8 Then
                                            If newhsn.StartsWith("0") Then
                                                newhsn = newhsn.Remove(0, 1)
                                            End If
                                        Else
                                            MsgBox("In eway csv file, HSN is not valid in row no " & DtCSV("seqno") & "")
                                            End
                                        End If


                                        hsnout = newhsn
                                    Else
                                        MsgBox("In EWAY file, HSN cannot be empty in row no " & DtCSV("seqno") & "")
                                        End
                                    End If

                                ElseIf ds.Rows.Count > 1 Then
                                    ' Emptiness is checked for every row of the group before any
                                    ' cleaning, so an empty cell is reported before a malformed
                                    ' one anywhere in the group.
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        If IsDBNull(ds.Rows(i)("HSN")) Then
                                            Dim newrowno As Integer = DtCSV("seqno") + i
                                            MsgBox("In eWAY csv file, 'HSN' cannot be empty in row no. " & newrowno & "")
                                            End
                                        End If

                                    Next
                                    For i As Integer = 0 To ds.Rows.Count - 1
                                        Dim newrowno As Integer = DtCSV("seqno") + i
                                        Dim hsn1 As String = ds.Rows(i)("HSN")
                                        Dim newhsn As String = ""
                                        For j As Integer = 0 To hsn1.Count - 1
                                            If hsn1(j) <> "'" Then
                                                newhsn = newhsn & hsn1(j)
                                            End If

                                        Next
                                        If newhsn.Length = 4 Or newhsn.Length = 8 Then
                                            If newhsn.StartsWith("0") Then
                                                newhsn = newhsn.Remove(0, 1)
                                            End If
                                        Else
                                            MsgBox("In eway csv file, HSN is not valid in row no " & newrowno & "")
                                            End
                                        End If
                                        ' The cleaned code is written back into the table
                                        ' GetSameRow returned, and the next loop reads these
                                        ' cleaned values.
                                        ds.Rows(i)("HSN") = newhsn

                                    Next
                                    ' Each cleaned code is converted to Integer, so the sort is
                                    ' numeric. From 401 and 4011000 the sorted list ends with
                                    ' 4011000, and that is the value emitted.
                                    Dim hsnlist As New List(Of Integer)
                                    For i As Integer = 0 To ds.Rows.Count - 1

                                        hsnlist.Add(ds.Rows(i)("HSN"))

                                    Next
                                    hsnlist.Sort()
                                    HSN = hsnlist.Item(hsnlist.Count - 1)
                                    hsnout = HSN.ToString
                                End If

                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & hsnout & ","

                            Case "DispatchState"
                                If IsDBNull(DtCSV("DispatchState")) Then
                                    MsgBox("In eway csv file, Dispatch State cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                End If
                                ' For the listed sub types, when TransactionType is regular or
                                ' bill to-ship to, the dispatch state must equal From_State
                                ' ignoring case. The comparison is on the names, not on codes.
                                Select Case LCase(DtCSV("SubType"))
                                    Case "supply", "job work", "recipient not known", "for own use", "exhibition or fairs", "line sales", "others", "job work return", "sales return"
                                        Select Case LCase(DtCSV("TransactionType"))
                                            Case "regular", "bill to-ship to"
                                                If LCase(DtCSV("From_State")) <> LCase(DtCSV("DispatchState")) Then
                                                    MsgBox("When Transaction Type is Bill To-Ship To,Bill From_State and Dispatch From_State should be same in row no " & DtCSV("seqno") & "")
                                                    End
                                                End If
                                        End Select
                                End Select
                                Dim y As String = ""

                                y = GetStateCode(DtCSV("DispatchState").ToString)
                                ' An empty code from GetStateCode means the dispatch state name
                                ' was not recognised, and the run ends. Otherwise codes 01 to 09
                                ' lose their leading zero, as for To_State, and the code is
                                ' written unquoted.
                                If y = "" Then
                                    MsgBox("Incomplete/Invalid DispatchState in EWAY file in row no " & DtCSV("seqno") & "")
                                    End
                                Else
                                    Select Case y
                                        Case "01", "02", "03", "04", "05", "06", "07", "08", "09"

                                            y = y.Replace("0", "")
                                    End Select
                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & y & ","

                                End If


                            Case "ShipToState"
                                If IsDBNull(DtCSV("ShipToState")) Then
                                    MsgBox("In eway csv file, ShipToState cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                End If
                                ' Mirror of DispatchState. For regular or bill from-dispatch from,
                                ' ShipToState must equal To_State by name, ignoring case.
                                Select Case LCase(DtCSV("SubType"))
                                    Case "supply", "job work", "recipient not known", "for own use", "exhibition or fairs", "line sales", "others", "job work return", "sales return"
                                        Select Case LCase(DtCSV("TransactionType"))
                                            Case "regular", "bill from-dispatch from"
                                                If LCase(DtCSV("To_State")) <> LCase(DtCSV("ShipToState")) Then
                                                    MsgBox("When Transaction Type is Bill From-Dispatch From,Bill To_State and Ship To_State should be same in row no " & DtCSV("seqno") & "")
                                                    End
                                                End If
                                        End Select
                                End Select

                                Dim z As String = ""

                                z = GetStateCode(DtCSV("ShipToState").ToString)
                                Select Case z
                                    Case "01", "02", "03", "04", "05", "06", "07", "08", "09"

                                        z = z.Replace("0", "")
                                End Select
                                ' Here the zero is stripped before the empty test. Stripping turns
                                ' "01" to "09" into "1" to "9" and never produces "", so the order
                                ' does not change which names are rejected.
                                If z = "" Then
                                    MsgBox("Incomplete/Invalid ShipToState in EWAY file in row no " & DtCSV("seqno") & "")
                                    End
                                Else

                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & z & ","
                                End If

                            Case "SupplyType"

                                If IsDBNull(DtCSV("SupplyType")) Then
                                    MsgBox("In eway csv file, SupplyType cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                End If

                                Dim supplytype As String = ""
                                Select Case DtCSV("SupplyType")
                                    Case "Inward"
                                        supplytype = "I"
                                    Case "Outward"
                                        supplytype = "O"
                                    Case Else
                                        MsgBox("Invalid value of Supply Type in EWAY.CSV in row no " & DtCSV("seqno") & "")
                                        End
                                End Select


                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(supplytype) & ","
                            ' All five rate mappings read the single TaxRate cell. The cell holds
                            ' five parts joined by plus signs, in the order sgstRate, cgstRate,
                            ' igstRate, cessRate, cessNonAdvol, and the mapping's jsonfieldname
                            ' picks the part. For example, "9+9+0+0+0" gives 9, 9, 0, 0 and 0.
                            Case "TaxRate", "TaxRate2", "TaxRate3", "TaxRate4", "TaxRate5"
                                Dim taxratepairval As String = ""
                                If Not IsDBNull(DtCSV("TaxRate")) Then

                                    Dim taxrate As String = DtCSV("TaxRate")
                                    Dim c As Integer = 0
                                    For t As Integer = 0 To taxrate.Count - 1
                                        If taxrate(t) = "+" Then
                                            c = c + 1
                                        End If
                                    Next
                                    ' Exactly four plus signs are required, so "9+9+0+0" fails.
                                    ' "9+9+0+0+" passes the count and leaves an empty fifth part,
                                    ' which IsNumeric rejects, so that part becomes 0.
                                    If c = 4 Then

                                        Dim taxratevals() As String = Split(taxrate, "+")
                                        Select Case structRows(0)("jsonfieldname")
                                            Case "sgstRate"
                                                ' A non-numeric part becomes 0 with no message. A
                                                ' numeric part is passed through
                                                ' RemoveZeroAfterDecimal and then matched as text
                                                ' against the allowed list, so the comparison is on
                                                ' strings, not numbers.
                                                If IsNumeric(taxratevals(0)) Then
                                                    taxratepairval = taxratevals(0)
                                                    taxratepairval = RemoveZeroAfterDecimal(taxratepairval)
                                                    Select Case taxratepairval
                                                        Case "0", "0.05", "0.125", "1.5", "2.5", "6", "9", "14", "0.25"
                                                        Case Else
                                                            MsgBox("Invalid value of TaxRate(SGST Rate) in EWAY.CSV in row no " & DtCSV("seqno") & "")
                                                            End
                                                    End Select
                                                Else
                                                    taxratepairval = "0"
                                                End If
                                            Case "cgstRate"
                                                If IsNumeric(taxratevals(1)) Then
                                                    taxratepairval = taxratevals(1)
                                                    taxratepairval = RemoveZeroAfterDecimal(taxratepairval)
                                                    Select Case taxratepairval
                                                        Case "0", "0.05", "0.125", "1.5", "2.5", "6", "9", "14", "0.25"
                                                        Case Else
                                                            MsgBox("Invalid value of TaxRate(CGST Rate) in EWAY.CSV in row no " & DtCSV("seqno") & "")
                                                            End
                                                    End Select
                                                Else
                                                    taxratepairval = "0"
                                                End If
                                            Case "igstRate"
                                                ' The IGST list pairs with the SGST and CGST list,
                                                ' each entry being twice one of theirs: 0.05 and
                                                ' 0.1, 0.125 and 0.25, 2.5 and 5, 9 and 18, 14 and
                                                ' 28. Each rate is still checked only against its
                                                ' own list.
                                                If IsNumeric(taxratevals(2)) Then
                                                    taxratepairval = taxratevals(2)
                                                    taxratepairval = RemoveZeroAfterDecimal(taxratepairval)
                                                    Select Case taxratepairval
                                                        Case "0", "0.1", "0.25", "3", "5", "12", "18", "28", "0.5"
                                                        Case Else
                                                            MsgBox("Invalid value of TaxRate(IGST Rate) in EWAY.CSV in row no " & DtCSV("seqno") & "")
                                                            End
                                                    End Select
                                                Else
                                                    taxratepairval = "0"
                                                End If
                                            Case "cessRate"
                                                ' cessRate and cessNonAdvol are each checked against
                                                ' their own fixed list of accepted values.
                                                If IsNumeric(taxratevals(3)) Then
                                                    taxratepairval = taxratevals(3)
                                                    taxratepairval = RemoveZeroAfterDecimal(taxratepairval)
                                                    Select Case taxratepairval
                                                        Case "0", "1", "3", "5", "11", "12", "12.5", "15", "17", "20", "21", "22", "36", "49", "60", "61", "65", "71", "72", "89", "96", "142", "160", "204", "290"
                                                        Case Else
                                                            MsgBox("Invalid value of TaxRate(Cess Rate) in EWAY.CSV in row no " & DtCSV("seqno") & "")
                                                            End
                                                    End Select
                                                Else
                                                    taxratepairval = "0"
                                                End If
                                            Case "cessNonAdvol"
                                                If IsNumeric(taxratevals(4)) Then
                                                    taxratepairval = taxratevals(4)
                                                    taxratepairval = RemoveZeroAfterDecimal(taxratepairval)
                                                    Select Case taxratepairval
                                                        Case "0", "400", "2076", "2747", "3668", "4006", "4170"
                                                        Case Else
                                                            MsgBox("Invalid value of TaxRate(Cess Non Avol Rate) in EWAY.CSV in row no " & DtCSV("seqno") & "")
                                                            End
                                                    End Select
                                                Else
                                                    taxratepairval = "0"
                                                End If
                                        End Select
                                        jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & taxratepairval & ","
                                    Else
                                        MsgBox("In EWAY csv file, the format of column 'Tax Rate' is invalid in row no. " & DtCSV("seqno") & "")
                                        End
                                    End If
                                Else
                                    ' When the TaxRate cell is empty, every rate field is written
                                    ' as 0 without any check.
                                    taxratepairval = "0"

                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & taxratepairval & ","
                                End If

                            Case "SubType"
                                ' SubType is mandatory. It is first checked against the set
                                ' allowed for the row's SupplyType, then mapped to a numeric code
                                ' written without quotes; for example, "Line Sales" gives 10.
                                If Not IsDBNull(DtCSV("SubType")) Then
                                    Dim x As String = ""
                                    ' SupplyType is compared here without LCase. A row whose
                                    ' SupplyType is neither exact text skips the allowed-set
                                    ' check, and only the mapping's Case Else can reject it.
                                    If DtCSV("SupplyType") = "Outward" Then
                                        Select Case LCase(DtCSV("SubType"))
                                            Case "supply", "skd/ckd/lots", "job work", "exhibition or fairs", "for own use", "others", "export", "line sales", "recipient not known"

                                            Case Else
                                                MsgBox("Invalid Sub type : " & DtCSV("SubType") & " in row no. " & DtCSV("seqno") & "")
                                                End
                                        End Select
                                    ElseIf DtCSV("SupplyType") = "Inward" Then
                                        Select Case LCase(DtCSV("SubType"))
                                            Case "supply", "import", "skd/ckd/lots", "job work return", "sales return", "exhibition or fairs", "for own use", "others"

                                            Case Else
                                                MsgBox("Invalid Sub type : " & DtCSV("SubType") & " in row no. " & DtCSV("seqno") & "")
                                                End
                                        End Select
                                    End If
                                    ' Each allowed sub type has a fixed code. For example, "job
                                    ' work return" is 6 and "recipient not known" is 11.
                                    Select Case LCase(DtCSV("SubType"))
                                        Case "supply"
                                            x = "1"
                                        Case "import"
                                            x = "2"
                                        Case "skd/ckd/lots"
                                            x = "9"
                                        Case "job work"
                                            x = "4"
                                        Case "job work return"
                                            x = "6"
                                        Case "sales return"
                                            x = "7"
                                        Case "exhibition or fairs"
                                            x = "12"
                                        Case "for own use"
                                            x = "5"
                                        Case "others"
                                            x = "8"
                                        Case "export"
                                            x = "3"
                                        Case "line sales"
                                            x = "10"
                                        Case "recipient not known"
                                            x = "11"
                                        Case Else
                                            MsgBox("Invalid Sub type : " & DtCSV("SubType") & " in row no. " & DtCSV("seqno") & "")
                                            End
                                    End Select
                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & x & ","
                                Else
                                    MsgBox("In EWAY csv File, Sub Type cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                End If

                            Case "DocType"
                                If IsDBNull(DtCSV("DocType")) Then
                                    MsgBox("In eway csv file, DocType cannot be empty in row no " & DtCSV("seqno") & "")
                                    End
                                End If
                                'Each supply type and sub type allows only certain document types,
                                'e.g. outward supply allows only tax invoice or bill of supply,
                                'inward import allows only bill of entry.
                                If DtCSV("SupplyType") = "Outward" Then
                                    Select Case LCase(DtCSV("SubType"))

                                        Case "supply"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "tax invoice", "bill of supply"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "export"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "tax invoice", "bill of supply"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "job work"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "skd/ckd/lots"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "tax invoice", "bill of supply", "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "recipient not known"

                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan", "others"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "for own use"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select

                                        Case "exhibition or fairs"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select

                                        Case "line sales"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "others"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan", "others"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                    End Select
                                ElseIf DtCSV("SupplyType") = "Inward" Then
                                    ' For inward supplies, import allows only a bill of entry,
                                    ' skd/ckd/lots allows four document types, and the remaining
                                    ' sub types allow a delivery challan, with others also
                                    ' allowing "others".
                                    Select Case LCase(DtCSV("SubType"))
                                        Case "supply"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "tax invoice", "bill of supply"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "import"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "bill of entry"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "skd/ckd/lots"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "tax invoice", "bill of supply", "bill of entry", "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "job work return"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "sales return"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "exhibition or fairs"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "for own use"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                        Case "others"
                                            Select Case LCase(DtCSV("DocType"))

                                                Case "delivery challan", "others"

                                                Case Else
                                                    MsgBox("In eway csv file, DocType has invalid data in row no " & DtCSV("seqno") & "")
                                                    End
                                            End Select
                                    End Select
                                End If

                                Dim x As String = ""

                                ' After the pairing checks, the document type is mapped to a
                                ' three-letter code written in quotes; for example, "Delivery
                                ' Challan" gives "CHL". An unknown type ends the run.
                                Select Case LCase(DtCSV("DocType"))
                                    Case "tax invoice"
                                        x = "INV"
                                    Case "bill of supply"
                                        x = "BIL"
                                    Case "bill of entry"
                                        x = "BOE"
                                    Case "delivery challan"
                                        x = "CHL"
                                    Case "credit note"
                                        x = "CNT"
                                    Case "others"
                                        x = "OTH"
                                    Case Else
                                        MsgBox("Invalid value of Doc Type in EWAY.CSV in row no " & DtCSV("seqno"))
                                        End
                                End Select
                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(x) & ","

                            Case "TransactionType"

                                ' TransactionType is mandatory. It maps to codes 1 to 4, written
                                ' without quotes; for example, "Bill From-Dispatch From" gives 3.
                                If Not IsDBNull(DtCSV("TransactionType")) Then

                                    Dim x As String = ""

                                    Select Case LCase(DtCSV("TransactionType"))
                                        Case "regular"
                                            x = "1"
                                        Case "bill to-ship to"
                                            x = "2"
                                        Case "bill from-dispatch from"
                                            x = "3"
                                        Case "combination of 2 and 3"
                                            x = "4"
                                        Case Else
                                            MsgBox("Invalid Transaction Type : " & DtCSV("TransactionType") & " in row no. " & DtCSV("seqno") & "")
                                            End
                                    End Select
                                    jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & x & ","
                                Else
                                    MsgBox("In EWAY csv File, Transaction Type cannot be empty in row no " & DtCSV("seqno") & "")
                                    End

                                End If
                            Case "TotalInvoiceValue"
                                ' The declared total is checked against a computed one: assessable
                                ' value, the three tax amounts, both cess amounts and Others are
                                ' added and then rounded to a whole number. Empty components count
                                ' as zero.
                                Dim rowtotInvval As New Decimal()
                                rowtotInvval = 0
                                Dim fileTotalInvoiceValue As New Decimal()
                                fileTotalInvoiceValue = 0
                                Dim totCgst As New Decimal()
                                totCgst = 0
                                Dim totSgst As New Decimal()
                                totSgst = 0
                                Dim totIgst As New Decimal()
                                totIgst = 0

                                Dim ds As DataTable = GetSameRow(DtCSV, dtEway)
                                If ds.Rows.Count = 1 Then
                                    'assessable value + IGST + SGST + CGST + cess + cess non advol + other charges of the item


                                    If Not IsDBNull(DtCSV("CGSTAmount")) Then
                                        totCgst = DtCSV("CGSTAmount")
                                    End If
                                    If Not IsDBNull(DtCSV("SGSTAmount")) Then
                                        totSgst = DtCSV("SGSTAmount")
                                    End If
                                    If Not IsDBNull(DtCSV("IGSTAmount")) Then
                                        totIgst = DtCSV("IGSTAmount")
                                    End If
                                    Dim itemassessablevalue As New Decimal()
                                    itemassessablevalue = 0
                                    If Not IsDBNull(DtCSV("AssessableValue")) Then
                                        itemassessablevalue = DtCSV("AssessableValue")
                                    End If
                                    Dim cessamount As New Decimal()
                                    cessamount = 0
                                    If Not IsDBNull(DtCSV("CessAmount")) Then
                                        cessamount = DtCSV("CessAmount")
                                    End If
                                    Dim cessnonadvolamount As New Decimal()
                                    cessnonadvolamount = 0
                                    If Not IsDBNull(DtCSV("CESSNonAdvolAmount")) Then
                                        cessnonadvolamount = DtCSV("CESSNonAdvolAmount")
                                    End If
                                    Dim others As New Decimal()
                                    others = 0
                                    If Not IsDBNull(DtCSV("Others")) Then
                                        others = DtCSV("Others")
                                    End If
                                    rowtotInvval = totCgst + totSgst + totIgst + itemassessablevalue + cessamount + cessnonadvolamount + others
                                    ' Math.Round on a Decimal rounds halves to the nearest even
                                    ' number, so 1000.5 becomes 1000 and 1001.5 becomes 1002.
                                    rowtotInvval = Math.Round(rowtotInvval)

                                    If IsDBNull(DtCSV("TotalInvoiceValue")) Then
                                        MsgBox("In eWAY csv file, 'Total Invoice Value' cannot be empty in row no. " & DtCSV("seqno") & "")
                                        End
                                    Else
                                        fileTotalInvoiceValue = DtCSV("TotalInvoiceValue")
                                        ' The declared total may exceed the rounded computed total
                                        ' by 0, 1 or 2 only; a declared total below it fails. With
                                        ' a computed 1000.4, which rounds to 1000, declared totals
                                        ' of 1000, 1001 and 1002 pass, while 999 and 1003 end the
                                        ' run.
                                        If fileTotalInvoiceValue - rowtotInvval <> 0 Then
                                            If fileTotalInvoiceValue - rowtotInvval <> 1 Then
                                                If fileTotalInvoiceValue - rowtotInvval <> 2 Then
                                                    MsgBox("In eWAY csv file, 'Total Invoice Value' has Invalid Data in row no. " & DtCSV("seqno") & "")
                                                    End

                                                End If

                                            End If
                                        End If
                                    End If

                                ElseIf ds.Rows.Count > 1 Then

                                    ' For a group, the components of the rows are added together
                                    ' and rounded once after the loop. The result is then compared
                                    ' with the first row's declared total.
                                    For i As Integer = 0 To ds.Rows.Count - 1

                                        'assessable value + IGST + SGST + CGST + cess + cess non advol + other charges of the item

                                        ' An empty tax cell counts as zero for this row.
                                        totCgst = 0 : totSgst = 0 : totIgst = 0
                                        If Not IsDBNull(ds.Rows(i)("CGSTAmount")) Then
                                            totCgst = ds.Rows(i)("CGSTAmount")
                                        End If
                                        If Not IsDBNull(ds.Rows(i)("SGSTAmount")) Then
                                            totSgst = ds.Rows(i)("SGSTAmount")
                                        End If
                                        If Not IsDBNull(ds.Rows(i)("IGSTAmount")) Then
                                            totIgst = ds.Rows(i)("IGSTAmount")
                                        End If
                                        Dim itemassessablevalue As New Decimal()
                                        itemassessablevalue = 0
                                        If Not IsDBNull(ds.Rows(i)("AssessableValue")) Then
                                            itemassessablevalue = ds.Rows(i)("AssessableValue")
                                        End If
                                        Dim cessamount As New Decimal()
                                        cessamount = 0
                                        If Not IsDBNull(ds.Rows(i)("CessAmount")) Then
                                            cessamount = ds.Rows(i)("CessAmount")
                                        End If
                                        Dim cessnonadvolamount As New Decimal()
                                        cessnonadvolamount = 0
                                        If Not IsDBNull(ds.Rows(i)("CESSNonAdvolAmount")) Then
                                            cessnonadvolamount = ds.Rows(i)("CESSNonAdvolAmount")
                                        End If
                                        Dim others As New Decimal()
                                        others = 0
                                        If Not IsDBNull(ds.Rows(i)("Others")) Then
                                            others = ds.Rows(i)("Others")
                                        End If
                                        rowtotInvval = rowtotInvval + (totCgst + totSgst + totIgst + itemassessablevalue + cessamount + cessnonadvolamount + others)
                                    Next

                                    ' Rounding once after summing can differ from rounding each
                                    ' row. For example, rows computing 100.4 and 200.4 sum to
                                    ' 300.8, which rounds to 301, whereas rounding each row first
                                    ' would give 300.
                                    rowtotInvval = Math.Round(rowtotInvval)


                                    If IsDBNull(ds.Rows(0)("TotalInvoiceValue")) Then
                                        MsgBox("In eWAY csv file, 'Total Invoice Value' cannot be empty in row no. " & DtCSV("seqno") & "")
                                        End
                                    Else
                                        fileTotalInvoiceValue = ds.Rows(0)("TotalInvoiceValue")
                                        If fileTotalInvoiceValue - rowtotInvval <> 0 Then
                                            If fileTotalInvoiceValue - rowtotInvval <> 1 Then
                                                If fileTotalInvoiceValue - rowtotInvval <> 2 Then

                                                    MsgBox("In eWAY csv file, 'Total Invoice Value' has Invalid Data in row no. " & DtCSV("seqno") & "")
                                                    End

                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Every other row of the group must repeat the first row's
                                    ' declared total exactly. An empty cell or a different amount
                                    ' ends the run at that row's number.
                                    For i As Integer = 1 To ds.Rows.Count - 1
                                        Dim newrowno As Integer = DtCSV("seqno") + i
                                        If IsDBNull(ds.Rows(i)("TotalInvoiceValue")) Then
                                            MsgBox("In eWAY csv file, 'Total Invoice Value' cannot be empty in row no. " & newrowno & "")
                                            End
                                        Else
                                            If fileTotalInvoiceValue <> ds.Rows(i)("TotalInvoiceValue") Then
                                                MsgBox("In eWAY csv file, 'Total Invoice Value' has Invalid Data in row no. " & newrowno & "")
                                                End
                                            End If
                                        End If
                                    Next
                                End If

                                ' The value written is the declared total, not the computed one.
                                ' If GetSameRow returns no rows, it stays at 0.
                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & fileTotalInvoiceValue & ","

                            Case "TransMode"

                                ' An empty TransMode is written as 1, the same code as road. rail,
                                ' air and ship map to 2, 3 and 4, and any other text ends the run.
                                Dim TransMode As Integer = 1
                                If Not IsDBNull(DtCSV("TransMode")) Then
                                    Select Case LCase(DtCSV("TransMode"))

                                        Case "road"
                                            TransMode = 1
                                        Case "rail"
                                            TransMode = 2
                                        Case "air"
                                            TransMode = 3
                                        Case "ship"
                                            TransMode = 4
                                        Case Else
                                            MsgBox("In EWAY csv file, invalid value of Trans Mode in row no " & DtCSV("seqno") & "")
                                            End
                                    End Select
                                End If
                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & TransMode & ","

                            Case "VehicleType"

                                Dim Vehicletypeval As String = ""
                                ' Only "odc", in any letter case, gives O. Every other value,
                                ' including an empty cell, gives R, so this field never stops the
                                ' run.
                                Select Case LCase(DtCSV("VehicleType").ToString)
                                    Case "regular"
                                        Vehicletypeval = "R"
                                    Case "odc"
                                        Vehicletypeval = "O"
                                    Case Else
                                        Vehicletypeval = "R"
                                End Select
                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & AddDoubleQuotesTostr(Vehicletypeval) & ","

                            Case "(Incremental field)"
                                ' The written number is rowindex1 plus one, so an index of 0 is
                                ' written as 1.
                                jsonpair = AddDoubleQuotesTostr(structRows(0)("jsonfieldname")) & ":" & (rowindex1 + 1) & ","
                        End Select


                End Select
            End If
        End If


        ' jsonpair is still "" for an unmapped column, a null or unhandled method, an unhandled
        ' data type, or a method "C" name that has no Case above.
        Return jsonpair
    End Function





End Class
