<%-- Sign-in stand-in (the larger program's sign-in is not part of this project): puts UserCode, UserName and HoCode
     from the query string into the session and opens the Monthly Stock Process page. --%>
<%@ Page Language="vb" %>
<script runat="server">
    Sub Page_Load()
        For Each Key As String In {"UserCode", "UserName", "HoCode"}
            Session(Key) = Request.QueryString(Key)
        Next
        Response.Redirect("PharmacyStore_MonthlyStockProcess.aspx")
    End Sub
</script>
