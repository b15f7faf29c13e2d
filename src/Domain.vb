Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.SqlDataLayer

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Sits between the page and the data layer: most methods just pass through to a new data
    ''' object, while ValidateStoreorOutlet and MonthlyStockProcessing hold the monthly closing
    ''' rules. Validation counts one month's unposted entries and picks one result code. Processing
    ''' checks the entry count, then, inside one transaction, checks each entry against its
    ''' ProcessDue row and rewrites its MonthlyStock month. GetHospitalSettings reads the first
    ''' Settings row, so that table needs at least one row.
    ''' </summary>
    Public Class SettingsBLL
        Public Function GetHospitalSettings() As HospitalSettingsDto
            Return New HospitalSettingsDto With {.CentralStore = New IndentDAL().CheckHospital().Rows(0)("CentralStore").ToString()}
        End Function
    End Class

    ''' <summary>The page creates it and calls no member.</summary>
    Public Class PharmacyStoreBLL
    End Class

    ''' <summary>The page creates it and calls no member.</summary>
    Public Class MenuBLL
    End Class

    Public Class UserProfileBLL
        Public Function GetUserGroups(ByVal UserCode As String) As DataTable
            Return New UserProfileDAL().GetUserGroups(UserCode)
        End Function
    End Class

    Public Class IndentBLL
        Public Function GetHospital() As DataTable
            Return New IndentDAL().GetHospital()
        End Function

        Public Function CheckHospital() As DataTable
            Return New IndentDAL().CheckHospital()
        End Function

        Public Function GetMonthlyStockOutletDetails(ByVal SearchCriteria As String, ByVal OutletCriteria As String) As DataTable
            Return New IndentDAL().GetMonthlyStockOutletDetails(SearchCriteria, OutletCriteria)
        End Function

        ''' <summary>Checks the month from ProcessDate for unposted entries: "Success", or the page's alert code.</summary>
        Public Function ValidateStoreorOutlet(ByVal sCode As String, ByVal sType As String, ByVal OpeningDate As DateTime, ByVal MhCode As String, ByVal ProcessDate As DateTime) As String
            ' One row of three counts; Receipts counts only positive quantities, so it never
            ' exceeds Entries.
            Dim Unposted As DataRow = New IndentDAL().GetUnpostedEntries(sCode, sType, ProcessDate)
            If sType = "NS" Then
                Return If(Unposted("Entries") > 0, "AlertMsg4", "Success")
            ElseIf Unposted("Receipts") > 0 Then
                Return "AlertMsg1"
            ElseIf Unposted("Entries") > 0 Then
                Return "AlertMsg2"
            ElseIf Unposted("Stations") > 0 Then
                Return "AlertMsg3"
            End If
            Return "Success"
        End Function

        ''' <summary>Processes the month of each entry in one transaction: "True", or why none was processed.</summary>
        Public Function MonthlyStockProcessing(ByVal MonthlyStock As IndentDTO) As String
            ' Val reads the leading number, so sCount "2" with one entry is refused before the
            ' database is touched.
            If Val(MonthlyStock.sCount) <> MonthlyStock.MonthlyStockProcessList.Count Then Return "Invalid Entry"
            Using Dal As New IndentDAL
                Dal.BeginTransaction()
                For Each Entry As IndentDTO In MonthlyStock.MonthlyStockProcessList
                    Dim Due As DataTable = Dal.GetProcessDue(Entry.OutorStoreCode, Entry.sType, Entry.MhCode)
                    ' Each early Return leaves the Using without Commit, so entries already
                    ' rewritten in this call are not kept.
                    If Due.Rows.Count = 0 Then Return "Invalid Entry"
                    ' Worked case: the first of the current month plus one month lies after today
                    ' and is refused; the first of last month plus one is at most today and
                    ' passes.
                    If Entry.processdate.AddMonths(1) > Date.Today Then Return "Cannot do Monthly Process in current month"
                    ' The date must equal Prc_NextDate exactly, time included.
                    If Entry.processdate <> Due.Rows(0)("Prc_NextDate") Then
                        Return String.Format("Incorrect Processing Date: {0} {1} is due for {2:MMMM yyyy}", Entry.sType, Entry.OutorStoreCode, Due.Rows(0)("Prc_NextDate")).PadRight(60)
                    End If
                    Try
                        Dal.DeleteMonthlyStock(Entry.OutorStoreCode, Entry.sType, Entry.processdate)
                    Catch ex As Exception
                        Return "Cannot delete from table MonthlyStock: " & ex.Message
                    End Try
                    ' Deleting first lets a month be processed again without duplicate rows; later
                    ' entries in this transaction see this write.
                    Dal.WriteMonthlyStock(Entry.OutorStoreCode, Entry.sType, Entry.processdate)
                Next
                Dal.Commit()
            End Using
            Return "True"
        End Function
    End Class

End Namespace
