<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PharmacyStore_MonthlyStockProcess.aspx.vb" Inherits="PharmacyStore_MonthlyStockProcess" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
  <title>Monthly Stock Process</title>
  <script src="node_modules/jquery/dist/jquery.min.js"></script>
  <script>
    var PageSize = 3;
    var Messages = {
      Error1: 'It has no opening date.', Error2: 'The month to process is not over yet.',
      AlertMsg1: 'The outlet has receipts not posted in the month.', AlertMsg2: 'The outlet has issues not posted in the month.',
      AlertMsg3: 'A nursing station that the outlet supplies has entries not posted in the month.',
      AlertMsg4: 'The nursing station has entries not posted in the month.', 'Error Happens': 'An error happened.'
    };
    function ShowMessage(text) { $('#msgText').text(Messages[text] || text); $('#msgBox').show(); }
    function HideMessage() { $('#msgBox').hide(); return false; }
    function SetPagination() {
      var pages = Math.ceil($('#tblList tbody tr').length / PageSize), pager = $('#pager').empty();
      for (var i = 1; i <= pages; i++) $('<a href="#"> ' + i + ' </a>').appendTo(pager);
      ShowPage(0);
    }
    function ShowPage(page) {
      $('#tblList tbody tr').each(function (i) { $(this).toggle(Math.floor(i / PageSize) == page); });
    }
    function Fail(check) { return function () { check.checked = false; ShowMessage('Error Happens'); }; }
    function ProcessRows() {
      var rows = $('.rowCheck:checked').closest('tr'), paramData = { sCount: String(rows.length) };
      $.each(['opendate', 'processdate', 'lastDate', 'sCode', 'sType', 'mhCode'], function (i, key) {
        paramData[key] = rows.map(function () { return this.dataset[key]; }).get().join(',');
      });
      PageMethods.StoreorOutlet_Process(paramData, function (answer) {
        ShowMessage(answer == 'success' ? 'The monthly stock is processed.' : answer);
        if (answer == 'success') $('#btSearch').click();
      }, Fail({}));
      return false;
    }
    $(document).on('click', '#pager a', function () { ShowPage($(this).index()); return false; });
    $(document).on('change', '#chkAll', function () { $('.rowCheck').prop('checked', this.checked).trigger('change'); });
    $(document).on('change', '.rowCheck', function () {
      var check = this;
      if (check.checked) PageMethods.ValidateStoreorOutlet($.extend({}, $(check).closest('tr')[0].dataset), function (answer) {
        if (answer != 'success') { check.checked = false; ShowMessage(answer); }
      }, Fail(check));
    });
  </script>
</head>
<body>
  <form id="MonthlyStockProcess" runat="server">
    <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
    <h2>Monthly Stock Process</h2>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate>
      <div id="SearchListDiv" runat="server">
        <table id="tblSearch1" runat="server"><tr><td>
          Hospital <asp:DropDownList ID="cmbDefaultHospital" runat="server" AutoPostBack="true" />
          Outlet code <input type="text" id="txtOutlet" runat="server" onchange="$('#hidOutletCode').val(this.value)" />
          <input type="hidden" id="hidOutletCode" runat="server" />
          <asp:Button ID="btSearch" runat="server" Text="Search" />
          <input type="hidden" id="hdnCentralHospital" runat="server" />
        </td></tr></table>
        <table id="tblList">
          <thead><tr><th><input type="checkbox" id="chkAll" /><asp:Label ID="lblSelectAll" runat="server" Text="Select all" /></th>
            <th>Code</th><th>Description</th><th>Type</th><th>Opening</th><th>Last processed</th><th>Process date</th></tr></thead>
          <tbody>
          <asp:Repeater ID="rptMonthlyStockInfo" runat="server"><ItemTemplate>
            <tr data-s-code='<%# Eval("Code") %>' data-s-type='<%# Eval("Type") %>' data-mh-code='<%# Eval("MhCode") %>'
              data-opendate='<%# Eval("OpeningDate", "{0:dd/MM/yyyy hh:mm:ss tt}") %>' data-last-date='<%# Eval("LastDate", "{0:dd/MM/yyyy hh:mm:ss tt}") %>'
              data-processdate='<%# Eval("ProcessDate", "{0:dd/MM/yyyy hh:mm:ss tt}") %>'>
              <td><input type="checkbox" class="rowCheck" /></td><td><%# Eval("Code") %></td><td><%# Eval("Description") %></td><td><%# Eval("Type") %></td>
              <td><%# Eval("OpeningDate", "{0:dd/MM/yyyy}") %></td><td><%# Eval("LastDate", "{0:dd/MM/yyyy}") %></td><td><%# Eval("ProcessDate", "{0:dd/MM/yyyy}") %></td>
            </tr>
          </ItemTemplate></asp:Repeater>
          </tbody>
        </table>
        <div id="pager"></div>
        <div id="divItemSelection" runat="server" style="display: none">No records found.</div>
        <asp:Button ID="btnProcess" runat="server" Text="Process" OnClientClick="return ProcessRows()" />
      </div>
    </ContentTemplate></asp:UpdatePanel>
    <asp:UpdateProgress ID="updateProgress2" runat="server" AssociatedUpdatePanelID="UpdatePanel1"><ProgressTemplate>Loading...</ProgressTemplate></asp:UpdateProgress>
    <div id="msgBox" style="display: none">
      <span id="msgText"></span>
      <asp:Button ID="MsgButton" runat="server" Text="OK" OnClientClick="return HideMessage()" />
      <asp:Button ID="CloseButton" runat="server" Text="X" OnClientClick="return HideMessage()" />
    </div>
  </form>
</body>
</html>
