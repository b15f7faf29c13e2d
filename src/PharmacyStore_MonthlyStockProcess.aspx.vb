Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text

Partial Class PharmacyStore_MonthlyStockProcess
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Hospital settings are read on every request, but the hospital list is filled and the first
    ''' search is run only on the initial load. On postbacks the drop-down keeps its items and
    ''' selection from the previous load.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim SettingsBLL As New SettingsBLL
        Dim HospitalSettingsDto As HospitalSettingsDto

        HospitalSettingsDto = SettingsBLL.GetHospitalSettings

        If IsPostBack = False Then
            ' The central-store value from the hospital settings is stored in ViewState under
            ' "CentralHospital", and only on the first load.
            Me.ViewState("CentralHospital") = HospitalSettingsDto.CentralStore
            ' LoadHospital must run before SearchMonthlyStockDetails, because the search reads
            ' cmbDefaultHospital.SelectedValue. After binding, the first item is "All" with value
            ' "A", which the search treats as no hospital filter.
            LoadHospital(Session("HoCode").ToString, "Y")
            SearchMonthlyStockDetails()
        End If
        ' This sits outside the IsPostBack check, so the visibility of btnProcess is worked out
        ' again from the user's Add right on every request, postbacks included.
        EditDelRights()
    End Sub

#Region "Events"
    ''' <summary>
    ''' A change of hospital re-runs the same search as btSearch, with the newly selected value.
    ''' </summary>
    Protected Sub cmbDefaultHospital_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbDefaultHospital.SelectedIndexChanged
        SearchMonthlyStockDetails()
    End Sub

#End Region

#Region "Functions"
    ''' <summary>
    ''' With addScriptTag True, the script is wrapped in a jQuery document-ready handler, so it runs
    ''' only once the page's DOM is built.
    ''' </summary>
    Private Sub RunScript(ByVal Script As String, Optional ByVal addScriptTag As Boolean = False)
        If addScriptTag = True Then
            Script = "$(document).ready(function() { " & _
                     "  " & Script & _
                     "});"
        End If
        ' The key is the current time to the second plus a value from Rnd, so several
        ' registrations in one request normally get distinct keys and do not replace one another.
        ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), DateTime.Now.ToString("yyyyMMddHHmmss") & Rnd(1500), Script, True)
    End Sub

    ''' <summary>
    ''' Builds SQL filter fragments from the hospital drop-down and the hidden outlet code. It
    ''' fetches outlet stock rows through IndentBLL.GetMonthlyStockOutletDetails, binds them to
    ''' rptMonthlyStockInfo, and shows or hides #divItemSelection to match.
    ''' </summary>
    Private Sub SearchMonthlyStockDetails()

        Dim SettingsBLL As New SettingsBLL
        Dim PharmacyStoreBLL As New PharmacyStoreBLL
        Dim HospitalSettingsDto As New HospitalSettingsDto
        Dim SearchCriteria As String = ""
        Dim OutletCriteria As String = ""
        Dim NsCriteria As String = ""
        Dim MonthlyStockInfo As New DataTable
        Dim GenFunction As New GenFunction

        ' Filters are added only when a real hospital is chosen; an empty value or "A" adds no
        ' hospital restriction. Example: value " H01 " appends " And Prc_Mhcode = 'H01' " to
        ' SearchCriteria. Single quotes are doubled, so O'K becomes O''K inside the literal.
        If cmbDefaultHospital.SelectedValue.Trim.Length > 0 And cmbDefaultHospital.SelectedValue <> "A" Then
            SearchCriteria &= " And Prc_Mhcode = '" & cmbDefaultHospital.SelectedValue.Trim.Replace("'", "''") & "' "
            OutletCriteria &= " And Outlet.Ouc_Mhcode = '" & cmbDefaultHospital.SelectedValue.Trim.Replace("'", "''") & "' "
            NsCriteria &= " And Nurstaton.NSC_MHCODE = '" & cmbDefaultHospital.SelectedValue.Trim.Replace("'", "''") & "' "
        End If

        ' A non-empty hidden outlet code narrows both SearchCriteria and OutletCriteria to that
        ' one outlet; an empty one leaves all outlets in.
        If hidOutletCode.Value <> "" Then
            SearchCriteria &= " And Outlet.Ou_Code = '" & hidOutletCode.Value.Trim.Replace("'", "''") & "' "
            OutletCriteria &= " And Outlet.Ou_Code = '" & hidOutletCode.Value.Trim.Replace("'", "''") & "' "
        End If

        MonthlyStockInfo = New IndentBLL().GetMonthlyStockOutletDetails(SearchCriteria, OutletCriteria)

        ' When rows come back, #divItemSelection is hidden and the client-side SetPagination is
        ' called after binding; when none come back, the div is shown instead.
        If MonthlyStockInfo.Rows.Count > 0 Then
            rptMonthlyStockInfo.DataSource = MonthlyStockInfo
            rptMonthlyStockInfo.DataBind()

            RunScript("$('#divItemSelection').hide();SetPagination()", True)
        Else
            ' Binding Nothing clears rows left in the repeater from an earlier search.
            rptMonthlyStockInfo.DataSource = Nothing
            rptMonthlyStockInfo.DataBind()
            RunScript("$('#divItemSelection').show();", True)
        End If


    End Sub
#End Region

    Protected Sub btSearch_Click(sender As Object, e As EventArgs) Handles btSearch.Click
        SearchMonthlyStockDetails()
    End Sub

    ''' <summary>
    ''' Called from client script with a string dictionary, it always answers with a status string
    ''' rather than throwing. "Error1" means opendate is missing, "Error2" means the process date is
    ''' too recent, then "success", an AlertMsg code or "Failure", and "Error Happens" on any
    ''' exception.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function ValidateStoreorOutlet(paramData As Dictionary(Of String, String)) As String
        Dim SuccessFlag As String
        Try
            Dim openingdate As DateTime
            Dim processdate As DateTime
            Dim lastprocceddate As DateTime
            Dim GenFunction As New GenFunction
            Dim sCode As String
            Dim sType As String
            Dim mhCode As String
            Dim opendate As String
            Dim IndentBLL As New IndentBLL
            Dim resp As Object


            ' The dictionary indexer throws KeyNotFoundException when a key is absent; the Catch
            ' turns that into "Error Happens".
            opendate = paramData("opendate")
            If Not IsNothing(paramData("opendate")) And paramData("opendate") <> "" Then
                ' Dates are parsed as day/month/year with 12-hour time and an AM/PM marker.
                GenFunction.ConvertToDate(opendate, openingdate, "dd/MM/yyyy hh:mm:ss tt")
            Else
                SuccessFlag = "Error1"
                Exit Try
            End If

            ' processdate and lastDate are optional; when empty they stay at DateTime.MinValue.
            If Not IsNothing(paramData("processdate")) And paramData("processdate") <> "" Then
                GenFunction.ConvertToDate(paramData("processdate"), processdate, "dd/MM/yyyy hh:mm:ss tt")
            End If

            If Not IsNothing(paramData("lastDate")) And paramData("lastDate") <> "" Then
                GenFunction.ConvertToDate(paramData("lastDate"), lastprocceddate, "dd/MM/yyyy hh:mm:ss tt")
            End If

            sCode = paramData("sCode")
            sType = paramData("sType")
            mhCode = paramData("mhCode")

            ' At least one month must pass after the process date. Example: process date on day 10
            ' of a month and today day 5 of the next month gives day 10 of the next month, which
            ' is later than today, so the result is "Error2". A MinValue process date plus one
            ' month is always in the past, so it passes.
            If (processdate.AddMonths(1) > Date.Now.Date) Then
                SuccessFlag = "Error2"
                Exit Try
            End If

            ' Only sType "Outlet" and "NS" are validated. Any other type, or a non-string reply,
            ' leaves SuccessFlag unassigned, so Nothing is returned.
            If sType = "Outlet" Then
                ' Backend "Success" becomes lowercase "success"; AlertMsg1 to AlertMsg3 pass
                ' through unchanged; any other string becomes "Failure".
                resp = New IndentBLL().ValidateStoreorOutlet(sCode, sType, openingdate, mhCode, processdate)
                If TypeOf resp Is String Then
                    If resp = "Success" Then
                        SuccessFlag = "success"
                    ElseIf resp = "AlertMsg1" Then
                        SuccessFlag = "AlertMsg1"
                    ElseIf resp = "AlertMsg2" Then
                        SuccessFlag = "AlertMsg2"
                    ElseIf resp = "AlertMsg3" Then
                        SuccessFlag = "AlertMsg3"
                    Else
                        SuccessFlag = "Failure"
                    End If
                End If
            ElseIf sType = "NS" Then
                ' For "NS", AlertMsg4 is the only alert code passed through.
                resp = New IndentBLL().ValidateStoreorOutlet(sCode, sType, openingdate, mhCode, processdate)
                If TypeOf resp Is String Then
                    If resp = "Success" Then
                        SuccessFlag = "success"
                    ElseIf resp = "AlertMsg4" Then
                        SuccessFlag = "AlertMsg4"
                    Else
                        SuccessFlag = "Failure"
                    End If
                End If
            End If

        Catch ex As Exception
            Dim GenFunction As New GenFunction
            GenFunction.AddToLogFile("Failed to ValidateStoreorOutlet :" & ex.Message, "", "", Nothing)
            SuccessFlag = "Error Happens"
        End Try

        Return (SuccessFlag)
    End Function

    ''' <summary>
    ''' Receives parallel comma-separated lists, one entry per selected store or outlet. It builds
    ''' one IndentDTO per entry and hands them all, wrapped with sCount, to
    ''' IndentBLL.MonthlyStockProcessing in a single call.
    ''' </summary>
    <System.Web.Services.WebMethod()>
    Public Shared Function StoreorOutlet_Process(paramData As Dictionary(Of String, String)) As String
        Dim SuccessFlag As String
        Try
            Dim IndentBLL As New IndentBLL
            Dim MonthlyStockProcessDetailsobj As IndentDTO
            Dim MonthlyStockProcessDetailsList As List(Of IndentDTO)
            Dim lastprocceddateList As String()
            Dim processdateList As String()
            Dim openingdateList As String()
            Dim lastprocceddate As DateTime
            Dim processdate As DateTime
            Dim openingdate As DateTime
            Dim GenFunction As New GenFunction
            Dim sCodeList As String()
            Dim sTypeList As String()
            Dim mhCodeList As String()
            Dim sCount As String
            Dim i As Integer
            Dim Status As String

            Dim openingdateText As String = paramData("opendate")
            ' Entries are matched by index, and the loop runs over sCodeList, so each other list
            ' needs at least that many entries. A shorter list raises an index exception, and the
            ' Catch returns "Failure". Example: sCode "O1,O2" with opendate "d1," splits into "d1"
            ' and "", so the second entry keeps a Nothing opening date.
            openingdateList = openingdateText.Split(",")
            Dim processdateText As String = paramData("processdate")
            processdateList = processdateText.Split(",")
            Dim lastprocceddateText As String = paramData("lastDate")
            lastprocceddateList = lastprocceddateText.Split(",")
            Dim sCode As String = paramData("sCode")
            sCodeList = sCode.Split(",")
            Dim sType As String = paramData("sType")
            sTypeList = sType.Split(",")
            Dim mhCode As String = paramData("mhCode")
            mhCodeList = mhCode.Split(",")

            sCount = paramData("sCount")
            MonthlyStockProcessDetailsobj = New IndentDTO
            MonthlyStockProcessDetailsList = New List(Of IndentDTO)
            For i = 0 To sCodeList.Count - 1 Step 1
                Dim objDto As New IndentDTO
                ' The dates are reset on each pass, so an entry with an empty date does not
                ' inherit the date parsed for the previous entry.
                openingdate = Nothing
                processdate = Nothing
                lastprocceddate = Nothing
                If IsNothing(openingdateList(i)) = False And openingdateList(i) <> "" Then
                    GenFunction.ConvertToDate(openingdateList(i), openingdate, "dd/MM/yyyy hh:mm:ss tt")
                End If

                If IsNothing(processdateList(i)) = False And processdateList(i) <> "" Then
                    GenFunction.ConvertToDate(processdateList(i), processdate, "dd/MM/yyyy hh:mm:ss tt")
                End If

                If IsNothing(lastprocceddateList(i)) = False And lastprocceddateList(i) <> "" Then
                    GenFunction.ConvertToDate(lastprocceddateList(i), lastprocceddate, "dd/MM/yyyy hh:mm:ss tt")
                End If

                objDto.OutorStoreCode = sCodeList(i)
                objDto.sType = sTypeList(i)
                objDto.openingdate = openingdate
                objDto.processdate = processdate
                objDto.lastprocceddate = lastprocceddate
                objDto.MhCode = mhCodeList(i)
                MonthlyStockProcessDetailsList.Add(objDto)
            Next

            ' sCount is passed through as received and is not compared with the number of entries.
            MonthlyStockProcessDetailsobj.sCount = sCount
            MonthlyStockProcessDetailsobj.MonthlyStockProcessList = MonthlyStockProcessDetailsList

            Status = New IndentBLL().MonthlyStockProcessing(MonthlyStockProcessDetailsobj)
            ' Only the exact text "True" counts as success; the other checks are substring
            ' matches, tried in this order.
            If Status = "True" Then
                SuccessFlag = "success"
            ElseIf Status.Contains("Invalid Entry") Then
                SuccessFlag = "Invalid Entry!"
            ElseIf Status.Contains("Incorrect Processing Date") Then
                ' Returns the 60 characters starting at "Incorrect". If fewer remain, Substring
                ' throws, and the Catch returns "Failure".
                SuccessFlag = Status.Substring(Status.IndexOf("Incorrect"), 60)
            ElseIf Status.Contains("Cannot delete from table") Then
                SuccessFlag = "Cannot delete from table at the moment. Please try after some time."
            ElseIf Status.Contains("Cannot do Monthly Process in current month") Then
                SuccessFlag = "Cannot do Monthly Process in current month."
            Else
                SuccessFlag = "Failure"
            End If


        Catch ex As Exception
            Dim GenFunction As New GenFunction
            GenFunction.AddToLogFile("Failed to ValidateStoreorOutlet :" & ex.Message, "", "", Nothing)
            ' Exception messages containing one of these three texts go back to the client
            ' verbatim; any other exception becomes "Failure".
            If ex.Message.Contains("Invalid Entry") Or ex.Message.Contains("Incorrect Processing Date") Or ex.Message.Contains("Cannot delete from table") Then
                SuccessFlag = ex.Message
            Else
                SuccessFlag = "Failure"
            End If

        End Try

        Return (SuccessFlag)
    End Function

    ''' <summary>
    ''' DSOFT and SUPERVISOR users, compared case-insensitively, get every hospital from
    ''' GetHospital. Other users get their user groups when hdnCentralHospital is "Y", and every
    ''' hospital otherwise.
    ''' </summary>
    Private Sub LoadHospital(ByVal Hocode As String, Optional ByVal _centralHos As String = "Y")
        Dim IndentBLL As New IndentBLL
        Dim HospitalDT As New DataTable
        ' This must run first, since it sets hdnCentralHospital, which is read just below.
        ChkCentralhospital()
        If Session("UserName").ToString.ToUpper() = "DSOFT" Or Session("UserName").ToString.ToUpper() = "SUPERVISOR" Then
            HospitalDT = IndentBLL.GetHospital()
        Else
            If hdnCentralHospital.Value = "Y" Then
                HospitalDT = New UserProfileBLL().GetUserGroups(Session("UserCode"))
            Else
                HospitalDT = IndentBLL.GetHospital()
            End If

        End If
        ' An empty table leaves the drop-down unbound and without the "All" item.
        If HospitalDT.Rows.Count > 0 Then
            cmbDefaultHospital.DataSource = HospitalDT
            cmbDefaultHospital.DataValueField = "MH_CODE"
            cmbDefaultHospital.DataTextField = "MHC_DESC"
            cmbDefaultHospital.DataBind()
            ' "All" is inserted after DataBind so the binding does not discard it, and at index 0
            ' so it is the default selection.
            cmbDefaultHospital.Items.Insert(0, New WebControls.ListItem("All", "A"))
        End If

    End Sub

    ''' <summary>
    ''' Copies CENTRALHOSPITAL from the first row of IndentBLL.CheckHospital into the hidden field;
    ''' an empty result table makes Rows(0) throw.
    ''' </summary>
    Private Sub ChkCentralhospital()
        Dim IndentBLL As New IndentBLL
        Dim HospitalDT As New DataTable
        HospitalDT = IndentBLL.CheckHospital()
        hdnCentralHospital.Value = HospitalDT.Rows(0)("CENTRALHOSPITAL")
    End Sub

    Private Sub EditDelRights()
        Dim BLLobj As New MenuBLL
        Dim RetDT As New DataTable
        Dim GetMenuScriptBldr As New StringBuilder
        Dim RightsDto As New UserRightsDto
        Dim SqlDAL As New Cylaza.Mediware.CAS.SqlDataLayer.UserProfileDAL

        ' Rights are looked up for the session's user and hospital under "PS" and
        ' "MONSTCKPROCESS". Only the Add right decides whether btnProcess is shown.
        RightsDto = SqlDAL.GetUserRightsByUniqueid(Session("UserCode"), "PS", "MONSTCKPROCESS", Session("HoCode"))
        If RightsDto.Add = True Then
            btnProcess.Visible = True
        Else
            btnProcess.Visible = False
        End If
    End Sub

End Class
