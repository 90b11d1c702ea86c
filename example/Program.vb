Imports belteRia
Imports System.Globalization
Imports MySqlConnector
Imports POSMySQL.POSControl

' Usage: example START END FROMSHOPS TOSHOPS STAFFID [DATATYPES]
' Dates are yyyy-MM-dd, the end day not included; shop lists are comma lists, "" for all.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim dbUtil As New CDBUtil
        ' ParseExact accepts only the yyyy-MM-dd form and throws on anything else; the date then
        ' becomes a quoted MySQL literal, so 2026-12-01 turns into '2026-12-01', the form the
        ' report calls take.
        Dim startDate = jalneNoUtil.jalneNoUtil.FormatDateForMySQL(Date.ParseExact(args(0), "yyyy-MM-dd", CultureInfo.InvariantCulture))
        Dim toDate = jalneNoUtil.jalneNoUtil.FormatDateForMySQL(Date.ParseExact(args(1), "yyyy-MM-dd", CultureInfo.InvariantCulture))
        ' Named by the staff ID, so staff 7 gets TransferDataLogReport7; the name is concatenated
        ' straight into the query that prints the result.
        Dim resultTableName = "TransferDataLogReport" & args(4)
        Dim errorText As String = ""
        Using cnn As New MySqlConnection(Environment.GetEnvironmentVariable("BELTERIA_DB"))
            cnn.Open()
            Dim ok As Boolean
            ' A sixth argument, the comma list of data types, picks the per-type report; without
            ' it the sale-data report runs, which takes no type list.
            If args.Length > 5 Then
                ok = TransferDataLogReport.DoroTransferDataLogReport(dbUtil, cnn, startDate, toDate, args(2), args(3), args(5), args(4), resultTableName, errorText)
            Else
                ok = TransferDataLogReport.DoroTransferDataLogReportForSaleData(dbUtil, cnn, startDate, toDate, args(2), args(3), args(4), resultTableName, errorText)
            End If
            If Not ok Then
                Console.Error.WriteLine(errorText)
                Return 1
            End If
            ' Values of each row are joined with tabs, and null cells print as empty text.
            For Each row As System.Data.DataRow In dbUtil.List("Select * From " & resultTableName & " Order By ExportDate, ProductLevelOrder", cnn).Rows
                Console.WriteLine(String.Join(vbTab, row.ItemArray))
            Next
        End Using
        Return 0
    End Function
End Module
