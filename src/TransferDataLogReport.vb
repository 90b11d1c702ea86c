Imports jalneNoUtil
Imports POSMySQL
Imports POSMySQL.POSControl
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports MySql.Data.MySqlClient

''' <summary>
''' Builds a report of transfer log activity per shop per day, shown next to that day's last session
''' close time, and writes it into a MySQL table whose name the caller supplies.
''' DoroTransferDataLogReport runs its steps in a fixed order on one connection: latest session
''' closes, staged transfer log rows, a per-day summary of those rows, a grid of every day for every
''' shop, and a final join into the result table. Each scratch table carries the staffID suffix, so
''' runs with different staff IDs use separate tables. The DATATYPE constants are the numeric codes
''' matched against TransferDataLog.DataType, and DoroTransferDataLogReportForSaleData fixes that
''' code to the sale value.
''' </summary>
Public Class TransferDataLogReport
    Public Const DATATYPE_TRANSFERDATATYPE As Integer = -1
    Public Const DATATYPE_SYNINFO As Integer = 0
    Public Const DATATYPE_PRODUCT As Integer = 1
    Public Const DATATYPE_COMPUTERRECEIPT As Integer = 2
    Public Const DATATYPE_PROMOTION As Integer = 3
    Public Const DATATYPE_COUPONVOUCHER As Integer = 4
    Public Const DATATYPE_MEMBER As Integer = 5
    Public Const DATATYPE_STAFF As Integer = 6
    Public Const DATATYPE_PREPAIDSMARTCARD As Integer = 7
    Public Const DATATYPE_PACKAGE As Integer = 8
    Public Const DATATYPE_INVENTORY As Integer = 9
    Public Const DATATYPE_MATERIAL As Integer = 10
    Public Const DATATYPE_CONFIG As Integer = 11
    Public Const DATATYPE_SALE As Integer = 12
    Public Const DATATYPE_COMMISSION As Integer = 13
    Public Const DATATYPE_REWARDPOINT As Integer = 14
    Public Const DATATYPE_DOCUMENTHEADER As Integer = 15
    Public Const DATATYPE_USERDEFINEDATA As Integer = 16
    Public Const DATATYPE_PAYTYPE As Integer = 17
    Public Const DATATYPE_TABLEROOM As Integer = 18
    Public Const DATATYPE_VENDOR As Integer = 19
    Public Const DATATYPE_FAVORITEPRODUCT As Integer = 20
    Public Const DATATYPE_TRANSACTIONHISTORY As Integer = 21
    Public Const DATATYPE_STOCKMATERIALSETTING As Integer = 22
    Public Const DATATYPE_DISCOUNTBUTTON As Integer = 23
    Public Const DATATYPE_SELECTEDPRODUCT As Integer = 24
    Public Const DATATYPE_SPASTAFFROOM As Integer = 25

    ''' <summary>
    ''' Passes DATATYPE_SALE as the text "12", so only sale transfer rows are counted; all other
    ''' arguments go through unchanged.
    ''' </summary>
    Public Shared Function DoroTransferDataLogReportForSaleData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal exportDataStartDate As String, ByVal exportDataToDate As String, ByVal groupOfExportFromShopID As String, _
                                          ByVal groupOfExportToShopID As String, ByVal staffID As String, ByVal resultTableName As String, ByRef errorText As String) As Boolean
        Return DoroTransferDataLogReport(dbUtil, objCnn, exportDataStartDate, exportDataToDate, groupOfExportFromShopID, groupOfExportToShopID, DATATYPE_SALE.ToString, staffID, resultTableName, errorText)
    End Function

    ''' <summary>
    ''' The two date arguments and the shop ID lists are put into the SQL text as they are, so dates
    ''' must already be MySQL date literals and shop lists must be comma-separated IDs. Returns True
    ''' when the result table is built; on any exception it sets errorText and returns False.
    ''' </summary>
    Public Shared Function DoroTransferDataLogReport(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal exportDataStartDate As String, ByVal exportDataToDate As String, ByVal groupOfExportFromShopID As String, _
                                            ByVal groupOfExportToShopID As String, ByVal dataType As String, ByVal staffID As String, ByVal resultTableName As String, ByRef errorText As String) As Boolean
        Dim selectSql As String
        Dim dtDummyDate As DataTable, toDate, startDate As Date
        Try

            'Find last session
            selectSql = "Drop Table If Exists SelectSessionForExportDataReport" & staffID & ";"
            ' The table is dropped first because the Create below uses If Not Exists and would
            ' otherwise keep rows left by an earlier run with the same staffID.
            dbUtil.sqlExecute(selectSql, objCnn)

            selectSql = "Create Table If Not Exists SelectSessionForExportDataReport" & staffID & " (ProductLevelID int NOT NULL, SessionDate date NULL, CloseSessionDateTime datetime NULL); "
            dbUtil.sqlExecute(selectSql, objCnn)
            ' The index covers (ProductLevelID, SessionDate), which are the keys the final join
            ' uses to match the date grid.
            selectSql = "ALTER TABLE SelectSessionForExportDataReport" & staffID & " ADD INDEX  ProductLevelDateIndex (ProductLevelID, SessionDate);"
            dbUtil.sqlExecute(selectSql, objCnn)

            ' Keeps one row per shop per session day, holding the latest close. A close is counted
            ' only if it falls strictly after midnight of the session date and before the next
            ' midnight; sessions closed on a later day drop out. The range includes the start date
            ' and excludes the end date.
            selectSql = "Insert INTO SelectSessionForExportDataReport" & staffID & "(ProductlevelID, SessionDate, CloseSessionDateTime) Select ProductLevelID, SessionDate, Max(CloseSessionDateTime) From Session Where SessionDate >= " & exportDataStartDate & _
                            " AND SessionDate < " & exportDataToDate & " AND  CloseSessionDateTime > SessionDate AND CloseSessionDateTime < Date_Add(SessionDate, Interval 1 Day) "
            ' An empty string means no shop filter, and the same rule applies to each shop list
            ' below.
            If groupOfExportFromShopID <> "" Then
                selectSql = selectSql + " AND ProductLevelID IN (" & groupOfExportFromShopID & ") "
            End If
            selectSql = selectSql + " Group by ProductLevelID, SessionDate "
            dbUtil.sqlExecute(selectSql, objCnn)
            'End Find last session

            'Create table to support through maximum ExportDateTime 
            selectSql = "Drop Table If Exists SelectExportDataLogReport" & staffID & ";"
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "Create Table If Not Exists SelectExportDataLogReport" & staffID & " (DataType int NOT NULL, ExportDateTime datetime NULL, ExportDate date NULL,  FromShopID int NOT NULL, DestinationShopID int NOT NULL); "
            dbUtil.sqlExecute(selectSql, objCnn)

            ' LogDateTime fills both ExportDateTime and the date column ExportDate, which keeps
            ' only the day part for grouping. Only GroupType = 1 rows are taken, and dataType is
            ' inserted as a raw IN list, so several codes separated by commas can be selected.
            selectSql = "Insert INTO SelectExportDataLogReport" & staffID & "(DataType, ExportDateTime, ExportDate,  FromShopID, DestinationShopID) Select DataType, LogDateTime, LogDateTime, FromShopID, DestinationShopID From TransferDataLog Where DataType IN (" & dataType & _
                            ") AND LogDateTime >= " & exportDataStartDate & " AND  LogDateTime < " & exportDataToDate & " AND GroupType = 1 "
            If groupOfExportFromShopID <> "" Then
                selectSql = selectSql + " AND FromShopID IN (" & groupOfExportFromShopID & ") "
            End If
            If groupOfExportToShopID <> "" Then
                selectSql = selectSql + " AND DestinationShopID IN (" & groupOfExportToShopID & ") "
            End If
            dbUtil.sqlExecute(selectSql, objCnn)

            selectSql = "Drop Table If Exists ExportDataLogSummary" & staffID & ";"
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "Create Table If Not Exists ExportDataLogSummary" & staffID & " (DataType int NOT NULL, NoExportData int NOT NULL, LastExportDateTime datetime NULL,  ExportDate date NULL, FromShopID int NOT NULL, DestinationShopID int NOT NULL); "
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "ALTER TABLE ExportDataLogSummary" & staffID & " ADD INDEX  ExportDataIndex (ExportDate, FromShopID);"
            dbUtil.sqlExecute(selectSql, objCnn)

            ' Three log rows from shop 5 to shop 7 on the same day with type 12 collapse into one
            ' row with NoExportData 3 and the latest of their three times.
            selectSql = "Insert INTO ExportDataLogSummary" & staffID & "(DataType, NoExportData, LastExportDateTime,  ExportDate,FromShopID, DestinationShopID) Select DataType, Count(*), Max(ExportDateTime), ExportDate, FromShopID, DestinationShopID From SelectExportDataLogReport" & staffID & " Group by DataType, ExportDate, FromShopID, DestinationShopID "
            dbUtil.sqlExecute(selectSql, objCnn)
            'End Create table to support through maximum ExportDateTime 


            'Find all date
            selectSql = "Drop Table If Exists DummyDateForExportDataLog" & staffID & ";"
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "Create Table If Not Exists DummyDateForExportDataLog" & staffID & " (StartDate date, EndDate date); "
            dbUtil.sqlExecute(selectSql, objCnn)

            ' MySQL turns the date literals into date values through this one-row table, so the
            ' day loop below uses the same dates the SQL filters used.
            selectSql = "Insert INTO DummyDateForExportDataLog" & staffID & "(StartDate, EndDate) VALUES(" & exportDataStartDate & ", " & exportDataToDate & ")"
            dbUtil.sqlExecute(selectSql, objCnn)

            selectSql = "Select * From DummyDateForExportDataLog" & staffID
            dtDummyDate = dbUtil.List(selectSql, objCnn)

            ' Rows(0) relies on the single insert above having succeeded.
            startDate = dtDummyDate.Rows(0).Item("StartDate")
            toDate = dtDummyDate.Rows(0).Item("EndDate")

            ' The same table name is reused for the date grid, so its first form has to be dropped
            ' first.
            selectSql = "Drop Table If Exists DummyDateForExportDataLog" & staffID & ";"
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "Create Table If Not Exists DummyDateForExportDataLog" & staffID & " (ExportDataDate date NULL, ProductLevelID int NOT NULL, ProductLevelCode varchar(20) NULL,  ProductLevelName varchar(50) NULL, ProductLevelOrder int NOT NULL); "
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "ALTER TABLE DummyDateForExportDataLog" & staffID & " ADD INDEX  ExportDataIndex (ExportDataDate, ProductLevelID);"
            dbUtil.sqlExecute(selectSql, objCnn)

            ' The loop covers a half-open range: a start of day D and an end of D+3 insert days D,
            ' D+1 and D+2. If the start is not before the end, no days are inserted and the result
            ' table stays empty.
            While DateTime.Compare(startDate, toDate) < 0

                ' Each pass copies every selected shop from ProductLevel, tagged with the current
                ' day, so the grid has one row per shop per day.
                selectSql = "Insert INTO DummyDateForExportDataLog" & staffID & "(ExportDataDate, ProductLevelID,  ProductLevelCode, ProductLevelName, ProductLevelOrder) Select " & jalneNoUtil.jalneNoUtil.FormatDateForMySQL(startDate) & ", ProductLevelID, ProductLevelCode,  ProductLevelName, ProductLevelOrder From ProductLevel "
                If groupOfExportFromShopID <> "" Then
                    selectSql = selectSql + " Where ProductLevelID IN (" & groupOfExportFromShopID & ") "
                Else
                    ' With no shop filter, shops flagged IsShop are used, except ProductLevelID 1.
                    selectSql = selectSql + "Where IsShop = 1 AND ProductLevelID <> 1 "
                End If

                dbUtil.sqlExecute(selectSql, objCnn)
                startDate = startDate.AddDays(1)
            End While
            'End Find all date

            selectSql = "Drop Table If Exists " & resultTableName & ";"
            dbUtil.sqlExecute(selectSql, objCnn)
            ' The result table is recreated on every call, so any rows already in that table are
            ' lost.
            selectSql = "Create Table If Not Exists " & resultTableName & " (ProductLevelID int NOT NULL, ProductLevelCode varchar(20) NULL,  ProductLevelName varchar(50) NULL, ProductLevelOrder int NOT NULL, ExportDate date NULL,  CloseLastSessionDateTime datetime NULL, NoExportData int NULL, LastExportDateTime datetime NULL,  ExportToShopID int NULL, DataType int NULL); "
            dbUtil.sqlExecute(selectSql, objCnn)
            selectSql = "ALTER TABLE " & resultTableName & " ADD INDEX  ExportDataDateIndex (ExportDate, ProductLevelID);"
            dbUtil.sqlExecute(selectSql, objCnn)

            ' The date grid drives the output, so the LEFT joins keep days that have no closed
            ' session or no transfers, with NULL in those columns. The session side has at most
            ' one row per shop and day. A day with transfers to several destinations or of several
            ' types repeats its grid row once for each summary row.
            selectSql = "Insert INTO " & resultTableName & "(ProductLevelID, ProductLevelCode, ProductLevelName,  ProductLevelOrder, ExportDate, CloseLastSessionDateTime, NoExportData, LastExportDateTime,  ExportToShopID, DataType)Select dd.ProductLevelID, dd.ProductLevelCode, dd.ProductLevelName, dd.ProductLevelOrder,  dd.ExportDataDate, ss.CloseSessionDateTime, el.NoExportData, el.LastExportDateTime,  el.DestinationShopID, el.DataType From DummyDateForExportDataLog" & staffID & " dd LEFT OUTER JOIN  SelectSessionForExportDataReport" & staffID & " ss ON dd.ProductLevelID = ss.ProductLevelID AND  dd.ExportDataDate = ss.SessionDate  LEFT OUTER JOIN ExportDataLogSummary" & staffID & " el ON el.FromShopID = dd.ProductLevelID AND  el.ExportDate = dd.ExportDataDate "
            dbUtil.sqlExecute(selectSql, objCnn)

        Catch ex As Exception
            ' Returning here skips the drops below, so scratch tables stay in place until the next
            ' call with this staffID drops them.
            errorText = ex.ToString
            Return False
        End Try
        ' These drops run outside the Try, so an error here is thrown to the caller instead of
        ' going into errorText. After they run, only resultTableName is left.
        selectSql = "Drop Table If Exists SelectSessionForExportDataReport" & staffID & ";"
        dbUtil.sqlExecute(selectSql, objCnn)

        selectSql = "Drop Table If Exists SelectExportDataLogReport" & staffID & ";"
        dbUtil.sqlExecute(selectSql, objCnn)

        selectSql = "Drop Table If Exists ExportDataLogSummary" & staffID & ";"
        dbUtil.sqlExecute(selectSql, objCnn)

        selectSql = "Drop Table If Exists DummyDateForExportDataLog" & staffID & ";"
        dbUtil.sqlExecute(selectSql, objCnn)
        ' True is returned only after all four scratch tables have been dropped.
        Return True
    End Function
End Class
