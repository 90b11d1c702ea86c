Imports System.Data
Imports MySqlConnector
Imports POSMySQL.POSControl
Imports Xunit

' Runs beside the server of tests/mariadb.sh, in its default strict sql_mode; one class, so the tests take the database in turn.
Public Class TransferDataLogReportTests
    Private ReadOnly dbUtil As New CDBUtil

    ''' <summary>
    ''' Opens the database named by BELTERIA_DB, empties the three tables, loads four product levels
    ''' (the fourth with 0 in its last column) and then runs rows, which may hold several statements
    ''' joined by semicolons; the caller disposes the connection.
    ''' </summary>
    Private Function Connect(ByVal rows As String) As MySqlConnection
        Dim cnn As New MySqlConnection(Environment.GetEnvironmentVariable("BELTERIA_DB"))
        cnn.Open()
        For Each sql In {"Delete From ProductLevel", "Delete From Session", "Delete From TransferDataLog",
                         "Insert Into ProductLevel Values (1, 'HQ', 'Head office', 1, 1), (2, 'S2', 'Shop 2', 2, 1), (3, 'S3', 'Shop 3', 3, 1), (4, 'W4', 'Warehouse', 4, 0)", rows}
            dbUtil.sqlExecute(sql, cnn)
        Next
        Return cnn
    End Function

    ''' <summary>
    ''' Report7 is the result table name the tests pass; the ordering fixes row indexes by day, then
    ''' shop, then type.
    ''' </summary>
    Private Function Report(ByVal cnn As MySqlConnection) As DataTable
        Return dbUtil.List("Select * From Report7 Order By ExportDate, ProductLevelID, DataType", cnn)
    End Function

    <Fact>
    Public Sub SaleDataReportCountsEachShopDay()
        Using cnn = Connect("Insert Into Session Values (2, '2026-12-01', '2026-12-01 20:00'), (2, '2026-12-01', '2026-12-01 22:00'), (2, '2026-12-02', '2026-12-03 01:00'); " &
                            "Insert Into TransferDataLog Values (12, '2026-12-01 10:00', 2, 1, 1), (12, '2026-12-01 21:00', 2, 1, 1), (1, '2026-12-01 11:00', 2, 1, 1), (12, '2026-12-01 12:00', 2, 1, 2)")
            Dim errorText As String = ""
            ' Two days, the end day excluded, times shops 2 and 3 gives the four rows asserted
            ' below; levels 1 and 4 get none.
            Assert.True(TransferDataLogReport.DoroTransferDataLogReportForSaleData(dbUtil, cnn, "'2026-12-01'", "'2026-12-03'", "", "", "7", "Report7", errorText), errorText)

            Dim rows = Report(cnn).Rows
            Assert.Equal(4, rows.Count)
            Assert.Equal({2, 3, 2, 3}, {rows(0)("ProductLevelID"), rows(1)("ProductLevelID"), rows(2)("ProductLevelID"), rows(3)("ProductLevelID")})
            ' Only the type 12 rows at 10:00 and 21:00 with 1 in the last column count, so the
            ' count is 2 and the last export is 21:00.
            Assert.Equal(2, rows(0)("NoExportData"))
            Assert.Equal(#12/1/2026 9:00:00 PM#, rows(0)("LastExportDateTime"))
            Assert.Equal(1, rows(0)("ExportToShopID"))
            Assert.Equal(12, rows(0)("DataType"))
            ' The later of shop 2's two sessions that day, 20:00 and 22:00.
            Assert.Equal(#12/1/2026 10:00:00 PM#, rows(0)("CloseLastSessionDateTime"))
            ' Shop 3 had no transfers yet still gets a row, filled with nulls.
            Assert.Equal({DBNull.Value, DBNull.Value, DBNull.Value}, {rows(1)("NoExportData"), rows(1)("ExportToShopID"), rows(1)("DataType")})
            Assert.Equal(DBNull.Value, rows(2)("NoExportData"))
            ' Null even though shop 2 has a session dated 2026-12-02, one that closes the next
            ' day.
            Assert.Equal(DBNull.Value, rows(2)("CloseLastSessionDateTime"))
            ' The call leaves no other table ending in 7 behind.
            Assert.Empty(dbUtil.List("Show Tables Where Tables_in_pos Like '%7'", cnn).Select("Tables_in_pos <> 'Report7'"))
        End Using
    End Sub

    <Fact>
    Public Sub DataTypeReportKeepsToTheGivenShops()
        Using cnn = Connect("Insert Into TransferDataLog Values (1, '2026-12-01 10:00', 2, 3, 1), (12, '2026-12-01 11:00', 2, 3, 1), (12, '2026-12-01 12:00', 2, 1, 1), (12, '2026-12-01 13:00', 3, 2, 1)")
            Dim errorText As String = ""
            ' Only transfers from shop 2 to shop 3 of types 1 and 12 qualify, so the 2-to-1 and
            ' 3-to-2 rows drop out and each type gets its own row counting 1.
            Assert.True(TransferDataLogReport.DoroTransferDataLogReport(dbUtil, cnn, "'2026-12-01'", "'2026-12-02'", "2", "3", "1,12", "7", "Report7", errorText), errorText)

            Dim rows = Report(cnn).Rows
            Assert.Equal(2, rows.Count)
            For i = 0 To 1
                Assert.Equal(2, rows(i)("ProductLevelID"))
                Assert.Equal(1, rows(i)("NoExportData"))
                Assert.Equal(3, rows(i)("ExportToShopID"))
            Next
            Assert.Equal({1, 12}, {rows(0)("DataType"), rows(1)("DataType")})
        End Using
    End Sub

    <Fact>
    Public Sub BadShopListReturnsTheServerError()
        Using cnn = Connect("Select 1")
            Dim errorText As String = ""
            ' The trailing comma in the shop list reaches the server unchanged; the call returns
            ' False with the server's syntax error text.
            Assert.False(TransferDataLogReport.DoroTransferDataLogReportForSaleData(dbUtil, cnn, "'2026-12-01'", "'2026-12-02'", "2,", "", "7", "Report7", errorText))
            Assert.Contains("SQL syntax", errorText)
        End Using
    End Sub
End Class
