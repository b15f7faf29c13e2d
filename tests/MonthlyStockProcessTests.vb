Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports Npgsql
Imports Xunit

''' <summary>The page's web methods, called as the browser calls them, on the sample data, which each test loads anew.</summary>
Public Class MonthlyStockProcessTests
    ''' <summary>
    ''' Drives the page's shared methods end to end and reads MonthlyStock or MonthlyProcess back
    ''' with raw SQL. Params builds the request dictionary from codes and month offsets, Mo renders
    ''' each offset in the page's date format, and Stock turns one month of OP1's items into a
    ''' comparable string. xUnit creates a new instance per test, so the constructor's reload
    ''' precedes every test.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = ConfigurationManager.ConnectionStrings("Pharmacy").ConnectionString

    Public Sub New()
        ' Climbs four folders from the test output folder to the db folder; the whole script runs
        ' as one command.
        Sql(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "db", "sample.sql")))
    End Sub

    Private Shared Function Sql(ByVal Text As String) As Object
        Using Connection As New NpgsqlConnection(ConnectionString)
            Connection.Open()
            ' ExecuteScalar returns the first column of the first row, or Nothing when there is
            ' none.
            Return New NpgsqlCommand(Text, Connection).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The first day of the month n months from now, as the page's script sends it.</summary>
    Private Shared Function Mo(ByVal n As Integer) As String
        ' With hh and tt, midnight renders as 12:00:00 AM.
        Return New Date(Today.Year, Today.Month, 1).AddMonths(n).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The fields of a row, or comma-separated of several, with the process months as offsets from now.</summary>
    Private Shared Function Params(ByVal sCode As String, ByVal sType As String, ByVal mhCode As String, ByVal Months As String, Optional ByVal sCount As String = "1") As Dictionary(Of String, String)
        Dim Dates As String() = Months.Split(","c).Select(Function(m) Mo(CInt(m))).ToArray()
        ' Every row gets an opening date four months back and an empty last date; Months "-2,0"
        ' gives lastDate ",", two empty fields.
        Return New Dictionary(Of String, String) From {{"sCode", sCode}, {"sType", sType}, {"mhCode", mhCode}, {"opendate", String.Join(",", Dates.Select(Function(d) Mo(-4)))},
                                                       {"processdate", String.Join(",", Dates)}, {"lastDate", New String(","c, Dates.Length - 1)}, {"sCount", sCount}}
    End Function

    Private Shared Function Stock(ByVal Month As Integer) As Object
        ' Rows read "item opening received issued closing", sorted by item and comma-joined.
        Return Sql("select string_agg(concat_ws(' ', Ms_Item, Ms_Opening, Ms_Received, Ms_Issued, Ms_Closing), ', ' order by Ms_Item) from MonthlyStock" &
                   " where Ms_Code = 'OP1' and Ms_Month = mo(" & Month & ")")
    End Function

    <Fact>
    Public Sub ProcessWritesTheMonthAndMovesTheLastProcessedDate()
        Assert.Equal("success", PharmacyStore_MonthlyStockProcess.StoreorOutlet_Process(Params("OP1", "Outlet", "H1", "-2")))
        ' PARA opens at 100, receives 50, issues 30 and closes at 120.
        Assert.Equal("AMOX 0 20 0 20, PARA 100 50 30 120", Stock(-2))
        Assert.Equal(True, Sql("select Prc_LastDate = mo(-1, -1) from MonthlyProcess where Prc_Code = 'OP1'"))
    End Sub

    <Fact>
    Public Sub NextMonthOpensWithTheProcessedClosing()
        PharmacyStore_MonthlyStockProcess.StoreorOutlet_Process(Params("OP1", "Outlet", "H1", "-2"))
        Assert.Equal("success", PharmacyStore_MonthlyStockProcess.StoreorOutlet_Process(Params("OP1", "Outlet", "H1", "-1")))
        ' The next month opens with the closing just written: PARA 120, less an issue of 10,
        ' closes at 110.
        Assert.Equal("AMOX 20 0 0 20, PARA 120 0 10 110", Stock(-1))
    End Sub

    <Theory>
    <InlineData("OP1", "Outlet", "H1", "-2", "success")>
    <InlineData("OP2", "Outlet", "H2", "-3", "AlertMsg1")>
    <InlineData("OP2", "Outlet", "H2", "-2", "AlertMsg2")>
    <InlineData("OP1", "Outlet", "H1", "-1", "AlertMsg3")>
    <InlineData("W1", "NS", "H1", "-1", "AlertMsg4")>
    <InlineData("W2", "NS", "H2", "0", "Error2")>
    Public Sub ValidatesTheMonthOrFindsWhatStopsIt(ByVal sCode As String, ByVal sType As String, ByVal mhCode As String, ByVal Month As String, ByVal Expected As String)
        Assert.Equal(Expected, PharmacyStore_MonthlyStockProcess.ValidateStoreorOutlet(Params(sCode, sType, mhCode, Month)))
    End Sub

    <Theory>
    <InlineData("OP1", "Outlet", "H1", "-2", "2", "Invalid Entry!")>
    <InlineData("OP1", "Outlet", "H2", "-2", "1", "Invalid Entry!")>
    <InlineData("OP1,W2", "Outlet,NS", "H1,H2", "-2,0", "2", "Cannot do Monthly Process in current month.")>
    <InlineData("OP1", "Outlet", "H1", "-1", "1", "Incorrect Processing Date: Outlet OP1 is due for ")>
    Public Sub ProcessingRefusesAndChangesNothing(ByVal sCode As String, ByVal sType As String, ByVal mhCode As String, ByVal Months As String, ByVal sCount As String, ByVal Expected As String)
        ' StartsWith ignores the due month and padding after the fixed wording. In the OP1,W2 row,
        ' OP1 is rewritten before W2, in the current month, is refused, so unchanged stock shows
        ' nothing was committed.
        Assert.StartsWith(Expected, PharmacyStore_MonthlyStockProcess.StoreorOutlet_Process(Params(sCode, sType, mhCode, Months, sCount)))
        ' OP1's month before any processing, so a refusal must leave it as is.
        Assert.Equal("PARA 0 0 0 0", Stock(-2))
    End Sub

    <Fact>
    Public Sub ProcessingTakesNoDateFromThePreviousRow()
        Sql("update MonthlyProcess set Prc_LastDate = mo(-2, -1) where Prc_Code = 'W1'")
        Dim Data As Dictionary(Of String, String) = Params("OP1,W1", "Outlet,NS", "H1,H1", "-2,-2", "2")
        ' The second row's date is left empty; the refusal naming W1 shows it does not take OP1's
        ' date.
        Data("processdate") = Mo(-2) & ","
        Assert.StartsWith("Incorrect Processing Date: NS W1 ", PharmacyStore_MonthlyStockProcess.StoreorOutlet_Process(Data))
        Assert.Equal("PARA 0 0 0 0", Stock(-2))
    End Sub

    <Fact>
    Public Sub ProcessingRowsLockedElsewhereCannotDelete()
        Using Locker As New NpgsqlConnection(ConnectionString)
            Locker.Open()
            Dim Transaction As NpgsqlTransaction = Locker.BeginTransaction()
            ' The open transaction holds row locks on MonthlyStock until Locker is disposed,
            ' blocking the process's delete.
            Call New NpgsqlCommand("select * from MonthlyStock for update", Locker, Transaction).ExecuteNonQuery()
            Assert.Equal("Cannot delete from table at the moment. Please try after some time.",
                         PharmacyStore_MonthlyStockProcess.StoreorOutlet_Process(Params("OP1", "Outlet", "H1", "-2")))
        End Using
    End Sub

    <Fact>
    Public Sub FailingCallWritesTheLog()
        Dim Log As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "App_Data", "App.log")
        ' Only text appended after this length is searched, so older log lines cannot pass the
        ' check.
        Dim Before As Integer = If(File.Exists(Log), File.ReadAllText(Log).Length, 0)
        Dim Data As Dictionary(Of String, String) = Params("OP1", "Outlet", "H1", "-2")
        ' Without sType the call fails; the generic reply and a logged line are expected.
        Data.Remove("sType")
        Assert.Equal("Error Happens", PharmacyStore_MonthlyStockProcess.ValidateStoreorOutlet(Data))
        Assert.Contains("Failed to ValidateStoreorOutlet :", File.ReadAllText(Log).Substring(Before))
    End Sub
End Class
