' Collects the distinct values of one column among the rows whose key column equals a search
' value, ends the program with a message when such a cell is empty, and maps invoice type names to
' short codes.
Imports System
Imports System.IO


Partial Public Class JSONClass

    Function getUniquevalueforvaluelist(ByVal searchvalue As String, ByVal dtb2b() As DataRow, ByVal valuelist As String, ByVal value As String, ByVal CsvFileName As String) As List(Of String)
        Dim uiv As New List(Of String)
        Try


            Dim dtb2buni As DataTable = New DataTable
            ' An empty row array makes CopyToDataTable throw, so the catch shows the error and an
            ' empty list is returned.
            dtb2buni = dtb2b.CopyToDataTable()

            Dim drv() As DataRow

            ' Single quotes are doubled so the search value stays one string literal in the Select
            ' filter, and Nothing becomes an empty string.
            drv = dtb2buni.Select(valuelist + " ='" + If(searchvalue, "").Replace("'", "''") + "'")

            For i = 0 To drv.Count() - 1
                Dim cellvalue = (ConvertToString(drv(i)(value)))

                If cellvalue = "" Then
                    ' End stops the whole program after the message, so no partial list is
                    ' returned.
                    MsgBox("In Csv " & CsvFileName & " file, " & value & " cannot be empty in Row No. " & drv(i)("seqno") & " Please check file again.")
                    End
                End If

                ' Keeps the first occurrence of each value in row order, so A, B, A gives A, B.
                If uiv.IndexOf((cellvalue)) < 0 Then
                    uiv.Add(cellvalue)
                End If


            Next


            Return uiv

        Catch ex As Exception
            MsgBox("ERROR_MESSAGE ( " + ex.Message + " )" + vbCrLf + vbCrLf + "STACK_TRACE  (" + ex.StackTrace.ToString() + " )")
        End Try
        Return uiv
    End Function
    Function ConvertToString(mcellvalue As Object) As String
        Dim value As String = ""
        If Not IsDBNull(mcellvalue) Then
            value = mcellvalue.ToString()
        End If
        Return value
    End Function

    Function GetInvtypeVal(ByVal invoicetype As String)
        Dim value As String = ""

        ' Matching ignores case, and any other name yields an empty string.
        Select Case invoicetype.ToLower
            Case "regular"
                value = "R"
            Case "sez supplies with payment"
                value = "SEWP"
            Case "sez supplies without payment"
                value = "SEWOP"
            Case "deemed exp"
                value = "DE"
            Case "supplies covered under section 7 of igst act"
                value = "CBW"

        End Select


        Return value

    End Function

End Class
