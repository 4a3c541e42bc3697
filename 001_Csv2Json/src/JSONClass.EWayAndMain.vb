' Turns CSV rows of e-way bill data into the portal's JSON text, and supplies lookups shared by
' the conversions: state names to state codes, unit names to unit codes, hashtable and list
' searches, and row comparison. EWAYJSONGenerator renames columns from the mapping table
' DtEWayBillJson, keeps one row per bill with GetUniqRows, then walks the mapping rows in
' ProcessDtCSVJSONEWAY, which collects each bill's lines through GetSameRow. Both grouping steps
' use CompareTwoDataRowsValues and treat rows as one bill when supplytype, docno, docdate,
' from_gstin and to_gstin all match. The JSON text accumulates in the shared field strfinalEWAY.
' Module1.Main reads the command line and runs either the GSTR1 or the e-way bill conversion.
Partial Public Class JSONClass

#Region "Convert GSTR1 Csv to Json"

    ''' <summary>
    ''' A value whose trimmed length is 2 is taken to be a code already and is returned unchanged,
    ''' untrimmed. Any other value is matched case-insensitively against the table, so "Maharashtra"
    ''' gives "27". An unknown name gives Nothing, because the lookup uses the default "Object"
    ''' fallback.
    ''' </summary>
    Public Function GetStateCode(ByVal StateName As String) As String
        If StateName.Trim.Length = 2 Then
            Return StateName
        Else
            Dim AStateCodeHashtable As New Hashtable()
            AStateCodeHashtable.Add("andaman and nicobar", "35")
            AStateCodeHashtable.Add("andhra pradesh", "37")
            AStateCodeHashtable.Add("arunachal pradesh", "12")
            AStateCodeHashtable.Add("assam", "18")
            AStateCodeHashtable.Add("bihar", "10")
            AStateCodeHashtable.Add("chhattisgarh", "22")
            AStateCodeHashtable.Add("chandigarh", "04")
            ' This key has a capital letter, but it still matches because GetValueFromHashTable
            ' lowercases both sides before comparing.
            AStateCodeHashtable.Add("dadar and nagar Haveli", "26")
            AStateCodeHashtable.Add("daman and diu", "25")
            AStateCodeHashtable.Add("delhi", "07")
            AStateCodeHashtable.Add("goa", "30")
            AStateCodeHashtable.Add("gujarat", "24")
            AStateCodeHashtable.Add("haryana", "06")
            AStateCodeHashtable.Add("himachal pradesh", "02")
            AStateCodeHashtable.Add("jammu and kashmir", "01")
            AStateCodeHashtable.Add("jharkhand", "20")
            AStateCodeHashtable.Add("karnataka", "29")
            AStateCodeHashtable.Add("kerala", "32")
            AStateCodeHashtable.Add("lakshadeep", "31")
            AStateCodeHashtable.Add("madhya pradesh", "23")
            AStateCodeHashtable.Add("maharashtra", "27")
            AStateCodeHashtable.Add("manipur", "14")
            AStateCodeHashtable.Add("meghalaya", "17")
            AStateCodeHashtable.Add("mizoram", "15")
            AStateCodeHashtable.Add("nagaland", "13")
            AStateCodeHashtable.Add("orissa", "21")
            AStateCodeHashtable.Add("pondicherry", "34")
            AStateCodeHashtable.Add("punjab", "03")
            AStateCodeHashtable.Add("rajasthan", "08")
            AStateCodeHashtable.Add("sikkim", "11")
            AStateCodeHashtable.Add("tamil nadu", "33")
            AStateCodeHashtable.Add("telangana", "36")
            AStateCodeHashtable.Add("tripura", "16")
            AStateCodeHashtable.Add("uttarakhand", "05")
            AStateCodeHashtable.Add("uttar pradesh", "09")
            AStateCodeHashtable.Add("west bengal", "19")
            AStateCodeHashtable.Add("other territory", "97")
            AStateCodeHashtable.Add("other countries", "99")
            Return GetValueFromHashTable(AStateCodeHashtable, LCase(StateName))
        End If
    End Function

    ''' <summary>
    ''' Maps a unit name to its code case-insensitively, so "Kilograms" gives "KGS". The table is
    ''' rebuilt on every call, and an unknown name returns Nothing.
    ''' </summary>
    Public Function GetUQCUnit(ByVal UQC As String) As String
        Dim AUnitHashtable As New Hashtable()
        AUnitHashtable.Add("bags", "BAG")
        AUnitHashtable.Add("bale", "BAL")
        AUnitHashtable.Add("bundles", "BDL")
        AUnitHashtable.Add("buckles", "BKL")
        AUnitHashtable.Add("billion of units", "BOU")
        AUnitHashtable.Add("box", "BOX")
        AUnitHashtable.Add("bottles", "BTL")
        AUnitHashtable.Add("bunches", "BUN")
        AUnitHashtable.Add("cans", "CAN")
        AUnitHashtable.Add("cubic meters", "CBM")
        AUnitHashtable.Add("cubic centimeters", "CCM")
        AUnitHashtable.Add("centi meters", "CMS")
        AUnitHashtable.Add("cartons", "CTN")
        AUnitHashtable.Add("dozens", "DOZ")
        AUnitHashtable.Add("drums", "DRM")
        AUnitHashtable.Add("great gross", "GGR")
        AUnitHashtable.Add("grammes", "GMS")
        AUnitHashtable.Add("gross", "GRS")
        AUnitHashtable.Add("gross yards", "GYD")
        AUnitHashtable.Add("kilograms", "KGS")
        AUnitHashtable.Add("kilolitre", "KLR")
        AUnitHashtable.Add("kilometre", "KME")
        AUnitHashtable.Add("mililitre", "MLT")
        AUnitHashtable.Add("meters", "MTR")
        AUnitHashtable.Add("metric ton", "MTS")
        AUnitHashtable.Add("numbers", "NOS")
        AUnitHashtable.Add("packs", "PAC")
        AUnitHashtable.Add("pieces", "PCS")
        AUnitHashtable.Add("pairs", "PRS")
        AUnitHashtable.Add("quintal", "QTL")
        AUnitHashtable.Add("rolls", "ROL")
        AUnitHashtable.Add("sets", "SET")
        AUnitHashtable.Add("square feet", "SQF")
        AUnitHashtable.Add("square meters", "SQM")
        AUnitHashtable.Add("square yards", "SQY")
        AUnitHashtable.Add("tablets", "TBS")
        AUnitHashtable.Add("ten gross", "TGM")
        AUnitHashtable.Add("thousands", "THD")
        AUnitHashtable.Add("tonnes", "TON")
        AUnitHashtable.Add("tubes", "TUB")
        AUnitHashtable.Add("us gallons", "UGS")
        AUnitHashtable.Add("units", "UNT")
        AUnitHashtable.Add("yards", "YDS")
        AUnitHashtable.Add("others", "OTH")
        Return GetValueFromHashTable(AUnitHashtable, LCase(UQC))
    End Function

#Region "Convert Eway Bill Csv to Json"

    ''' <summary>
    ''' The result is a single JSON object with a version and a billLists array holding one object
    ''' per bill, or "" when the CSV has no rows.
    ''' </summary>
    Public Function EWAYJSONGenerator(ByVal dtEway As DataTable, ByVal dtUserFields As DataTable) As String
        Dim DtEwayJson As DataTable : DtEwayJson = DtEWayBillJson.Select("CSVfilename='eway'").CopyToDataTable
        dtEway = SetColHeadingsEWAY(dtEway, DtEwayJson) 'Set collumn Headers as per json format
        dtEway = AddSequenceNoColomnDt(dtEway) 'New column is added to add sequence of row to get indirect invoices
        Dim strfinalEWAY As String = ""
        If dtEway.Rows.Count > 0 Then
            ' This local name hides the shared field of the same name; the bill text is built in
            ' the field and arrives here through the return value of ProcessDtCSVJSONEWAY.
            strfinalEWAY = "{" & AddDoubleQuotesTostr("version") & ":" & AddDoubleQuotesTostr("1.0.0219") & "," & AddDoubleQuotesTostr("billLists") & ":["
            Dim Dtgroups As DataTable = GetUniqRows(dtEway)
            Dim str As String = ""
            For i = 0 To Dtgroups.Rows.Count - 1
                ' str is overwritten on each pass, but the returned field keeps growing, so the
                ' value after the last group holds the text of every bill.
                str = ProcessDtCSVJSONEWAY(Dtgroups.Rows(i), DtEwayJson, 0, 0, dtUserFields, dtEway)
            Next
            If str.Length > 0 Then
                ' Drops the trailing comma left after the last bill's closing "]},".
                str = str.Remove(str.Length - 1)
            End If
            strfinalEWAY = strfinalEWAY & str
            strfinalEWAY = strfinalEWAY & "]}"
        End If
        EWAYJSONGenerator = strfinalEWAY
    End Function

    ''' <summary>
    ''' Walks the mapping rows from startIndex and appends "name":value text for Dtrow to
    ''' strfinalEWAY. A "levelfield" row opens a JSON array named by its jsonfieldname and marks the
    ''' next row as the item level. At that row, each line of the same bill is emitted as its own
    ''' object by a recursive call that starts at the item row. Because ItemNoLvlIndx is local and
    ''' starts at -1, the recursive call writes plain pairs and does not recurse again.
    ''' </summary>
    Public Function ProcessDtCSVJSONEWAY(ByVal Dtrow As DataRow, ByVal dtjsoncsv As DataTable, ByVal startIndex As Integer, ByVal rowindex As Integer, ByVal dtUserFields As DataTable, ByVal dtEway As DataTable) As String
        Dim ItemNoLvlIndx As Integer = -1
        For k = startIndex To dtjsoncsv.Rows.Count - 1
            If Not LCase(dtjsoncsv.Rows(k)("csvcolname")) = "levelfield" Then
                Dim LineString As String = dtjsoncsv.Rows(k)("CSVcolName")
                Dim strr As String = ""

                If k = ItemNoLvlIndx Then
                    If LineString = "(Incremental field)" Then
                        Dim DtLineitems As DataTable = GetSameRow(Dtrow, dtEway)
                        For m = 0 To DtLineitems.Rows.Count - 1
                            strfinalEWAY &= "{"
                            ProcessDtCSVJSONEWAY(DtLineitems.Rows(m), dtjsoncsv, k, m, dtUserFields, dtEway)
                            strfinalEWAY &= "},"
                        Next
                        ' Removes the comma after the last item object before the array and the
                        ' bill object are closed.
                        strfinalEWAY = strfinalEWAY.Remove(strfinalEWAY.Length - 1)
                        strfinalEWAY &= "]},"
                        ' Moves the loop counter to the end so that this bill's outer loop stops
                        ' after the items. The mapping rows after the item level were already
                        ' written once per line by the recursive calls.
                        k = dtjsoncsv.Rows.Count - 1

                    End If
                Else

                    ' Each pair from getJsonValuePairEWAY is taken to end in a comma; the last
                    ' mapping row drops that one character so the object ends cleanly.
                    If k = dtjsoncsv.Rows.Count - 1 Then
                        strr = getJsonValuePairEWAY(LineString, dtjsoncsv, Dtrow, startIndex, rowindex, dtUserFields, dtEway)
                        strr = strr.Remove(strr.Length - 1)
                    Else
                        ' The first mapping row opens the bill object; the matching "}" comes from
                        ' the "]}," written after the item array.
                        If k = 0 Then
                            strr = "{" & getJsonValuePairEWAY(LineString, dtjsoncsv, Dtrow, startIndex, rowindex, dtUserFields, dtEway)
                        Else
                            strr = getJsonValuePairEWAY(LineString, dtjsoncsv, Dtrow, startIndex, rowindex, dtUserFields, dtEway)
                        End If

                    End If
                End If
                strfinalEWAY = strfinalEWAY & strr

            Else
                Dim StrLevel As String = ""
                StrLevel = dtjsoncsv.Rows(k)("jsonfieldname")
                StrLevel = AddDoubleQuotesTostr(StrLevel) & ":["
                ItemNoLvlIndx = k + 1
                strfinalEWAY = strfinalEWAY & StrLevel
            End If
        Next
        ProcessDtCSVJSONEWAY = strfinalEWAY
    End Function

    ''' <summary>
    ''' Keeps the first row of each bill, in input order. A row is left out when some kept row
    ''' differs from it in none of the five key columns. For example, two rows with equal keys that
    ''' differ only in item columns give a difference list such as "itemno,qty", so only the first
    ''' row is kept.
    ''' </summary>
    Function GetUniqRows(ByVal dtEway As DataTable) As DataTable
        Dim dtTempUniq As New DataTable : dtTempUniq = dtEway.Clone
        For m = 0 To dtEway.Rows.Count - 1
            ' DTgrp refers to the same table as dtTempUniq, so rows imported earlier in this loop
            ' are compared against later ones.
            Dim DTgrp As DataTable = dtTempUniq
            Dim existsatindex As Integer = 0
            For n = 0 To DTgrp.Rows.Count - 1
                Dim rr As String = "" : rr = CompareTwoDataRowsValues(DTgrp.Rows(n), dtEway.Rows(m))
                ' The test uses Contains on the comma-joined list of differing column names, so a
                ' row counts as the same bill when no key column name appears in that list.
                If rr.Contains("supplytype") = False AndAlso rr.Contains("docno") = False AndAlso rr.Contains("docdate") = False AndAlso rr.Contains("from_gstin") = False AndAlso rr.Contains("to_gstin") = False Then
                    existsatindex = 1
                End If

            Next
            If existsatindex = 0 Then
                dtTempUniq.ImportRow(dtEway.Rows(m))
            End If
        Next
        GetUniqRows = dtTempUniq
    End Function

    ''' <summary>
    ''' Returns every row of dtEway, Dtrow's own row included, that matches Dtrow on the five key
    ''' columns. The rows come back in input order and give the item lines of one bill.
    ''' </summary>
    Function GetSameRow(ByVal Dtrow As DataRow, ByVal dtEway As DataTable) As Object
        Dim dtTempSame As New DataTable : dtTempSame = dtEway.Clone
        For m = 0 To dtEway.Rows.Count - 1
            Dim rr As String = ""
            rr = CompareTwoDataRowsValues(dtEway.Rows(m), Dtrow)
            If rr.Contains("supplytype") = False AndAlso rr.Contains("docno") = False AndAlso rr.Contains("docdate") = False AndAlso rr.Contains("from_gstin") = False AndAlso rr.Contains("to_gstin") = False Then
                dtTempSame.ImportRow(dtEway.Rows(m))
            End If
        Next
        GetSameRow = dtTempSame
    End Function

    ''' <summary>
    ''' Both sides go through GetStateCode, so a name and a two-character code can compare equal,
    ''' for example "delhi" and "07".
    ''' </summary>
    Function CompareTwoStateCode(ByVal FirstState As String, ByVal SecondState As String) As Boolean
        Dim CompareStateCode As Boolean = False

        FirstState = GetStateCode(FirstState)
        SecondState = GetStateCode(SecondState)

        If FirstState = SecondState Then
            CompareStateCode = True
        Else
            CompareStateCode = False
        End If

        Return CompareStateCode
    End Function

    ''' <summary>
    ''' The state is turned into a code first and then compared with what StartLetter returns for
    ''' the GSTIN with argument 2.
    ''' </summary>
    Function CompareStateCodeWithGSTINCode(ByVal FirstState As String, ByVal GSTIN As String, ByVal fileName As String) As Boolean
        Dim CompareGSTINCode As Boolean = False

        FirstState = GetStateCode(FirstState)

        Dim SecondState As String = StartLetter(GSTIN, 2, fileName)

        If FirstState = SecondState Then
            CompareGSTINCode = True
        Else
            CompareGSTINCode = False
        End If

        Return CompareGSTINCode
    End Function

    ''' <summary>
    ''' Plain string equality, so case and surrounding spaces count as differences.
    ''' </summary>
    Function CompareTwoGSTIN(ByVal FirstGSTIN As String, ByVal SecondGSTIN As String) As Boolean
        Dim CompareGSTIN As Boolean = False

        If FirstGSTIN = SecondGSTIN Then
            CompareGSTIN = True
        Else
            CompareGSTIN = False
        End If

        Return CompareGSTIN
    End Function

    ''' <summary>
    ''' Trims trailing zeros from the fractional part: "12.500" gives "12.5" and "12.000" gives
    ''' "12". A value with no dot is returned unchanged. A value with more than one dot splits into
    ''' more than two parts and returns 0. Value is passed ByRef but is not modified.
    ''' </summary>
    Function RemoveZeroAfterDecimal(ByRef Value As String) As Object
        RemoveZeroAfterDecimal = 0

        If Value.Contains(".") Then
            Dim valueArr As String() = Value.Split(CChar("."))
            If valueArr.Length = 2 Then
                Dim strnumtotake As Object = valueArr(0)  'Whole no
                Dim strAftDec As Object = valueArr(1).ToString.TrimEnd("0".ToCharArray)
                If strAftDec = "" Then
                    RemoveZeroAfterDecimal = strnumtotake
                Else
                    RemoveZeroAfterDecimal = strnumtotake & "." & strAftDec
                End If
            End If
        Else
            RemoveZeroAfterDecimal = Value
        End If

        Return RemoveZeroAfterDecimal
    End Function

#End Region

    ''' <summary>
    ''' Returns the first index that matches, or -1. With exactMatch the comparison is
    ''' case-sensitive; without it both sides are lowercased. When exactMatch is True, only the
    ''' first branch can ever match.
    ''' </summary>
    Function FindIndexListOfString(ByVal listStr As List(Of String), ByVal StringVal As String, Optional ByVal exactMatch As Boolean = False) As Integer
        Dim IndexOfList As Integer = -1

        For m = 0 To listStr.Count - 1
            If StringVal = listStr(m) And exactMatch = True Then
                IndexOfList = m
                Return IndexOfList
            ElseIf exactMatch = False Then
                If LCase(StringVal) = LCase(listStr(m)) Then
                    IndexOfList = m
                    Return IndexOfList
                End If
            End If
        Next

        Return IndexOfList
    End Function

    ''' <summary>
    ''' Scans the keys linearly, comparing each trimmed key with AKeyName without regard to case. A
    ''' null table is treated as empty. When nothing is found, or the value is DBNull, the result
    ''' depends on ReturnValueTypeIfNothing: "Integer" gives -1, "Date" gives 1900-01-01, "Boolean"
    ''' gives False, "Object" gives Nothing, and any other type name gives "".
    ''' </summary>
    Public Function GetValueFromHashTable(ByVal AHashTable As Hashtable, ByVal AKeyName As String, Optional ByVal ReturnValueTypeIfNothing As String = "Object") As Object
        Dim currVal As Object = Nothing
        If AHashTable Is Nothing Then AHashTable = New Hashtable
        For i As Integer = 0 To AHashTable.Keys.Count - 1
            Dim strKey As String = AHashTable.Keys(i).ToString.Trim
            If LCase(strKey) = LCase(AKeyName) Then
                ' Reads the entry with the trimmed key. A key stored with surrounding spaces
                ' therefore finds no entry, and the call falls through to the fallback value.
                currVal = AHashTable.Item(strKey)
                Exit For
            End If
        Next
        If IsDBNull(currVal) Or currVal Is Nothing Then
            Select Case LCase(ReturnValueTypeIfNothing)
                Case LCase("Object")
                    currVal = Nothing
                Case LCase("String")
                    currVal = ""
                Case LCase("Integer")
                    currVal = -1
                Case LCase("Date")
                    currVal = New Date(1900, 1, 1)
                Case LCase("Boolean")
                    currVal = False
                Case Else
                    currVal = ""
            End Select
        End If

        Return currVal
    End Function

    ''' <summary>
    ''' Returns the first key whose value equals mValue. Each value is read through the lowercased
    ''' key, so only lowercase keys can match. When no value matches, the last key scanned is
    ''' returned, or "" for an empty table.
    ''' </summary>
    Public Function GetKeyFromHashTable(ByVal AHashTable As Hashtable, ByVal mValue As Object) As String
        Dim strKey As String = ""
        For i As Integer = 0 To AHashTable.Keys.Count - 1
            strKey = AHashTable.Keys(i)
            If AHashTable.Item(LCase(strKey)) = mValue Then Return strKey
        Next
        Return strKey
    End Function

    ''' <summary>
    ''' Returns a comma-separated list of the lowercased names of the columns whose values differ,
    ''' or "" when every column is equal. The comparison method is chosen by the runtime type of the
    ''' first row's value: strings are compared after trimming, numbers with &lt;&gt;, and anything
    ''' else, DBNull included, with Object.Equals. The second row must have every column of the
    ''' first, because columns are read by name.
    ''' </summary>
    Public Function CompareTwoDataRowsValues(ByRef FirstDataRow As DataRow, ByRef SecondDataRow As DataRow) As String
        Dim differences As String = ""
        For i = 0 To FirstDataRow.ItemArray.Count - 1
            Select Case LCase(FirstDataRow(i).GetType().Name)
                Case "string"
                    If FirstDataRow(LCase(FirstDataRow.Table.Columns(i).ColumnName)).ToString().Trim() <> SecondDataRow(LCase(FirstDataRow.Table.Columns(i).ColumnName)).ToString().Trim() Then
                        differences = differences & IIf(differences.Trim.Length = 0, "", ",") & LCase(FirstDataRow.Table.Columns(i).ColumnName)

                        Continue For
                    End If
                Case "int16", "int32", "int64", "integer", "single", "double"

                    If FirstDataRow(LCase(FirstDataRow.Table.Columns(i).ColumnName)) <> SecondDataRow(LCase(FirstDataRow.Table.Columns(i).ColumnName)) Then
                        differences = differences & IIf(differences.Trim.Length = 0, "", ",") & LCase(FirstDataRow.Table.Columns(i).ColumnName)
                        Continue For
                    End If
                Case Else
                    If Not Object.Equals(FirstDataRow(LCase(FirstDataRow.Table.Columns(i).ColumnName)), SecondDataRow(LCase(FirstDataRow.Table.Columns(i).ColumnName))) Then
                        differences = differences & IIf(differences.Trim.Length = 0, "", ",") & LCase(FirstDataRow.Table.Columns(i).ColumnName)
                    End If
            End Select
        Next
        CompareTwoDataRowsValues = differences
    End Function

#End Region


End Class

Module Module1
    Private mclass As New JSONClass()

    ''' <summary>
    ''' args(1) is the mode, "0" for GSTR1 and "1" for e-way bill. args(2) is a pipe-separated list
    ''' of the period (yyyyMM, read in mode 0 only), the CSV folder (mode 0) or e-way bill CSV file
    ''' (mode 1), and the GSTIN. Mode "1" also needs six more fields: tax-or-transport flag, legal
    ''' name, address, place, state and pincode. Fewer fields cause an index error.
    ''' </summary>
    Sub Main()
        ' The CSV amounts are read, and the JSON numbers written, with a decimal point whatever the
        ' machine's culture; dates keep the culture's own format.
        Dim culture As Globalization.CultureInfo = CType(Globalization.CultureInfo.CurrentCulture.Clone(), Globalization.CultureInfo)
        culture.NumberFormat = Globalization.CultureInfo.InvariantCulture.NumberFormat
        Threading.Thread.CurrentThread.CurrentCulture = culture
        Dim args() As String = System.Environment.GetCommandLineArgs()
        Dim cnvrt As String = args(1).Trim
        Dim b = args(2).Trim
        Dim vArr() As String = b.Split("|")

        Dim enddate As String = vArr(0).Trim
        Dim csvpath As String = vArr(1).Trim
        Dim ID As String = vArr(2).Trim

        Dim TaxOrTrans As String = ""
        Dim legalname As String = ""
        Dim address As String = ""
        Dim place As String = ""
        Dim state As String = ""
        Dim pincode As String = ""

        If cnvrt = "1" Then
            TaxOrTrans = vArr(3).Trim
            legalname = vArr(4).Trim
            address = vArr(5).Trim
            place = vArr(6).Trim
            state = vArr(7).Trim
            pincode = vArr(8).Trim
        End If

        If cnvrt = "0" Then
            mclass.GSTR1_To_Json(csvpath, csvpath, enddate, ID)
        ElseIf cnvrt = "1" Then
            Dim dotIndex = csvpath.IndexOf(".")
            ' The output name is everything before the first dot plus ".JSON", so "bills.csv"
            ' becomes "bills.JSON". A name without a dot makes IndexOf return -1, and Left raises
            ' an ArgumentException.
            Dim jsonfile As String = Left(csvpath, dotIndex) & ".JSON"

            ' A single-row table that carries the party details from the command line into the
            ' e-way bill conversion.
            Dim UserFields As DataTable = New DataTable()
            UserFields.Columns.Add("GSTIN")
            UserFields.Columns.Add("LegalName")
            UserFields.Columns.Add("Address")
            UserFields.Columns.Add("Place")
            UserFields.Columns.Add("State")
            UserFields.Columns.Add("Pincode")
            UserFields.Columns.Add("TaxOrTrans")

            Dim newrow As DataRow = UserFields.NewRow()
            newrow("GSTIN") = ID
            newrow("LegalName") = legalname
            newrow("Address") = address
            newrow("Place") = place
            newrow("State") = state
            newrow("Pincode") = pincode
            newrow("TaxOrTrans") = TaxOrTrans
            UserFields.Rows.Add(newrow)

            mclass.EWayBill_To_Json(csvpath, jsonfile, UserFields)

        End If


        ' Runs after the conversion and only shows a message; it does not change the output.
        If CheckInternetConnection() = False Then
            MsgBox("No Internet connection open")
        End If
    End Sub

    ''' <summary>
    ''' The TcpClient constructor opens the connection, so any failure to resolve or connect raises
    ''' an exception and gives False. Port 80 is the default.
    ''' </summary>
    Public Function CheckInternetConnection(Optional ByVal mPortNo As Short = 80) As Boolean
        Try
            Dim TC As New Net.Sockets.TcpClient("www.google.com", mPortNo)
            TC.Close()
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
