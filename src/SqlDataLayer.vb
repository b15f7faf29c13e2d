Imports System.Configuration
Imports Cylaza.Mediware.CAS.Core
Imports Npgsql

Namespace Cylaza.Mediware.CAS.SqlDataLayer

    ''' <summary>Runs SQL with the values as @p0, @p1, ...: Fill on its own, Execute in the transaction begun.</summary>
    Public Class DataAccess
        Implements IDisposable

        ''' <summary>
        ''' Reads and writes the pharmacy's PostgreSQL tables through Npgsql. DataAccess owns one
        ''' connection per instance and an optional transaction on it; IndentDAL and UserProfileDAL
        ''' only supply SQL and values to its Fill and Execute. A reader just calls Fill; a writer
        ''' must call BeginTransaction, then Execute, then Commit on the same instance and dispose
        ''' it, as MonthlyStockProcessing does.
        ''' </summary>
        Private ReadOnly Connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Pharmacy").ConnectionString)
        ''' <summary>
        ''' Nothing until BeginTransaction; Command attaches it to every command, so afterwards Fill
        ''' also reads inside the transaction.
        ''' </summary>
        Private Transaction As NpgsqlTransaction

        Protected Function Fill(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Table As New DataTable
            ' The adapter opens a closed connection for the fill and closes it again; after
            ' BeginTransaction it stays open.
            Using Adapter As New NpgsqlDataAdapter(Command(Sql, Values))
                Adapter.Fill(Table)
            End Using
            Return Table
        End Function

        Protected Sub Execute(ByVal Sql As String, ByVal ParamArray Values() As Object)
            ' ExecuteNonQuery needs an open connection, so Execute works only after
            ' BeginTransaction.
            Command(Sql, Values).ExecuteNonQuery()
        End Sub

        Private Function Command(ByVal Sql As String, ByVal Values() As Object) As NpgsqlCommand
            Dim Cmd As New NpgsqlCommand(Sql, Connection, Transaction)
            For i As Integer = 0 To Values.Length - 1
                ' Names follow position: the first value is @p0, the second @p1; a value used
                ' twice in the SQL is passed once.
                Cmd.Parameters.AddWithValue("p" & i, Values(i))
            Next
            Return Cmd
        End Function

        Public Sub BeginTransaction()
            Connection.Open()
            Transaction = Connection.BeginTransaction()
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the connection ends any transaction not yet committed without keeping it.
            Connection.Dispose()
        End Sub
    End Class

    Public Class IndentDAL
        Inherits DataAccess

        Public Function GetHospital() As DataTable
            Return Fill("select MH_CODE, MHC_DESC from Hospital order by MH_CODE")
        End Function

        Public Function CheckHospital() As DataTable
            Return Fill("select * from Settings")
        End Function

        Public Function GetMonthlyStockOutletDetails(ByVal SearchCriteria As String, ByVal OutletCriteria As String) As DataTable
            ' The criteria strings are appended as SQL text. Ordering by type descending, then
            ' code, puts Outlet rows before NS rows, e.g. OP1, OP2, W1, W2.
            Return Fill("select Prc_Code as Code, Ou_Desc as Description, Prc_Type as Type, Prc_Mhcode as MhCode, Prc_OpenDate as OpeningDate," &
                        " Prc_LastDate as LastDate, Prc_NextDate as ProcessDate from ProcessDue join Outlet on Ou_Code = Prc_Code where Prc_Type = 'Outlet'" & SearchCriteria &
                        " union all select Prc_Code, Ns_Desc, Prc_Type, Prc_Mhcode, Prc_OpenDate, Prc_LastDate, Prc_NextDate from ProcessDue" &
                        " join Nurstaton on Ns_Code = Prc_Code join Outlet on Ou_Code = Ns_Outlet where Prc_Type = 'NS'" & OutletCriteria & " order by 3 desc, 1")
        End Function

        ''' <summary>Counts the unposted receipts and entries of Code, and those of the stations it supplies, in the month.</summary>
        Public Function GetUnpostedEntries(ByVal Code As String, ByVal Type As String, ByVal FromDate As DateTime) As DataRow
            ' All counts cover unposted rows dated from FromDate up to, not including, one month
            ' later; Stations counts NS entries of every station whose Ns_Outlet is Code. An
            ' aggregate without group by returns one row, so Rows(0) exists even when nothing
            ' matches.
            Return Fill("select count(*) filter (where Se_Code = @p0 and Se_Type = @p1 and Se_Qty > 0) as Receipts," &
                        " count(*) filter (where Se_Code = @p0 and Se_Type = @p1) as Entries," &
                        " count(*) filter (where Se_Type = 'NS' and Se_Code in (select Ns_Code from Nurstaton where Ns_Outlet = @p0)) as Stations" &
                        " from StockEntry where not Se_Posted and Se_Date >= @p2 and Se_Date < @p2 + interval '1 month'", Code, Type, FromDate).Rows(0)
        End Function

        Public Function GetProcessDue(ByVal Code As String, ByVal Type As String, ByVal MhCode As String) As DataTable
            ' Empty when no row matches all three values; MonthlyStockProcessing treats that as an
            ' invalid entry.
            Return Fill("select * from ProcessDue where Prc_Code = @p0 and Prc_Type = @p1 and Prc_Mhcode = @p2", Code, Type, MhCode)
        End Function

        Public Sub DeleteMonthlyStock(ByVal Code As String, ByVal Type As String, ByVal Month As DateTime)
            Execute("delete from MonthlyStock where Ms_Code = @p0 and Ms_Type = @p1 and Ms_Month = @p2", Code, Type, Month)
        End Sub

        ''' <summary>Writes each item's month from the previous closing and the posted entries; moves the last processed date.</summary>
        Public Sub WriteMonthlyStock(ByVal Code As String, ByVal Type As String, ByVal Month As DateTime)
            ' Worked case: last month's closing 100, posted receipts 50 and issues 30 give opening
            ' 100, received 50, issued 30, closing 120. A positive Se_Qty counts as received and a
            ' negative one as issued; an item without last month's row opens at 0. Both statements
            ' run as one command.
            Execute("insert into MonthlyStock select @p0, @p1, Item, @p2, sum(Opening), sum(Received), sum(Issued), sum(Opening + Received - Issued) from" &
                    " (select Ms_Item as Item, Ms_Closing as Opening, 0 as Received, 0 as Issued from MonthlyStock" &
                    " where Ms_Code = @p0 and Ms_Type = @p1 and Ms_Month = @p2 - interval '1 month'" &
                    " union all select Se_Item, 0, greatest(Se_Qty, 0), greatest(-Se_Qty, 0) from StockEntry" &
                    " where Se_Code = @p0 and Se_Type = @p1 and Se_Posted and Se_Date >= @p2 and Se_Date < @p2 + interval '1 month') as Moves group by Item;" &
                    " update MonthlyProcess set Prc_LastDate = @p2 + interval '1 month' - interval '1 day' where Prc_Code = @p0 and Prc_Type = @p1", Code, Type, Month)
        End Sub
    End Class

    Public Class UserProfileDAL
        Inherits DataAccess

        Public Function GetUserRightsByUniqueid(ByVal UserCode As String, ByVal ModuleCode As String, ByVal UniqueId As String, ByVal HoCode As String) As UserRightsDto
            Dim Rights As DataTable = Fill("select ""Add"" from UserRights where UserCode = @p0 and Module = @p1 and UniqueId = @p2 and MH_CODE = @p3",
                                           UserCode, ModuleCode, UniqueId, HoCode)
            ' No matching row gives Add = False.
            Return New UserRightsDto With {.Add = Rights.Rows.Count > 0 AndAlso CBool(Rights.Rows(0)(0))}
        End Function

        Public Function GetUserGroups(ByVal UserCode As String) As DataTable
            Return Fill("select Hospital.* from UserHospital join Hospital using (MH_CODE) where UserCode = @p0 order by MH_CODE", UserCode)
        End Function
    End Class

End Namespace
