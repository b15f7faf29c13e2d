Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>The page through the running site (start.sh), signed in through the stand-in.</summary>
Partial Public Class MonthlyStockProcessTests
    ''' <summary>
    ''' Checks the rendered page through the running site: SignIn returns the page's HTML, PostBack
    ''' replays its hidden fields with chosen fields changed, and Texts pulls values out with a
    ''' regex. The client keeps cookies between calls, so a PostBack after SignIn runs as that user.
    ''' </summary>
    Private ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Private Function SignIn(ByVal UserCode As String, ByVal UserName As String, ByVal HoCode As String) As String
        Return Client.GetStringAsync("SignIn.aspx?UserCode=" & UserCode & "&UserName=" & UserName & "&HoCode=" & HoCode).Result
    End Function

    ''' <summary>Posts the page back as its form does, with the fields given as name, value, name, value.</summary>
    Private Function PostBack(ByVal Page As String, ByVal ParamArray Fields() As String) As String
        ' Copies only fields named with two leading underscores; every other field must come in
        ' Fields.
        Dim Form As Dictionary(Of String, String) = Regex.Matches(Page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""").Cast(Of Match)().ToDictionary(Function(m) m.Groups(1).Value, Function(m) m.Groups(2).Value)
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        ' Page supplies field values only; the post always goes to the monthly stock page.
        Return Client.PostAsync("PharmacyStore_MonthlyStockProcess.aspx", New FormUrlEncodedContent(Form)).Result.Content.ReadAsStringAsync().Result
    End Function

    Private Shared Function Texts(ByVal Page As String, ByVal Pattern As String) As String
        ' Joins group 1 of every match with commas, in page order.
        Return String.Join(",", Regex.Matches(Page, Pattern).Cast(Of Match)().Select(Function(m) m.Groups(1).Value))
    End Function

    <Theory>
    <InlineData("SUPERVISOR", "Y", "All,City Hospital,North Hospital")>
    <InlineData("Anna", "Y", "All,City Hospital")>
    <InlineData("Anna", "N", "All,City Hospital,North Hospital")>
    Public Sub PageListsTheRowsAndTheHospitalsTheUserMayChoose(ByVal UserName As String, ByVal CentralHospital As String, ByVal Hospitals As String)
        Sql("update Settings set CENTRALHOSPITAL = '" & CentralHospital & "'")
        Dim Page As String = SignIn("U1", UserName, "H1")
        Assert.Equal(Hospitals, Texts(Page, "<option[^>]*>([^<]+)<"))
        Assert.Equal("OP1,OP2,W1,W2", Texts(Page, "data-s-code='(\w+)'"))
    End Sub

    <Theory>
    <InlineData("__EVENTTARGET", "cmbDefaultHospital", "cmbDefaultHospital", "H2", "OP2,W2")>
    <InlineData("btSearch", "Search", "hidOutletCode", "OP1", "OP1,W1")>
    Public Sub PostBackListsTheHospitalOrTheOutlet(ByVal Name1 As String, ByVal Value1 As String, ByVal Name2 As String, ByVal Value2 As String, ByVal Codes As String)
        ' Changing the hospital or searching one outlet narrows the rows to that hospital's or
        ' outlet's codes.
        Assert.Equal(Codes, Texts(PostBack(SignIn("U1", "SUPERVISOR", "H1"), Name1, Value1, Name2, Value2), "data-s-code='(\w+)'"))
    End Sub

    <Theory>
    <InlineData("U1", "H1", True)>
    <InlineData("U2", "H2", False)>
    Public Sub ProcessButtonOnlyWithTheAddRight(ByVal UserCode As String, ByVal HoCode As String, ByVal Shown As Boolean)
        ' The button is found by its id; U2 at H2 should lack it.
        Assert.Equal(Shown, SignIn(UserCode, "Anna", HoCode).Contains("id=""btnProcess"""))
    End Sub
End Class
