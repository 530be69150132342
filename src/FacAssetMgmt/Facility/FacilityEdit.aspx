<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FacilityEdit" %>
<!DOCTYPE html>
<html>
<head>
<title>FacilityEdit</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
<script type="text/javascript">
var NotClosing = 0;
function SelectAll(id) {
  var head = document.getElementById(id);
  var els = document.forms[0].elements;
  for (var i = 0; i < els.length; i++) {
    var e = els[i];
    if (e.type == 'checkbox' && e.id.indexOf('cbxSelect') >= 0 && e.id != id) e.checked = head.checked;
  }
}
var Msg = '';
window.onload = function () { if (Msg != '') alert(Msg); };
</script>
</head>
<body>
<form id="form1" runat="server">
<div><input type="hidden" id="hCurTab" runat="server" /></div>
<div><asp:RequiredFieldValidator ID="rfvFacID" runat="server" ControlToValidate="txtFacID" ErrorMessage="The field 'Facility ID' is required" EnableClientScript="false" /></div>
<div><asp:CustomValidator ID="cvFacID" runat="server" EnableClientScript="false" ErrorMessage="This facility ID is already used by another facility" Display="Dynamic" /></div>
<div>Facility ID <asp:TextBox ID="txtFacID" runat="server" /></div>
<div>Facility type <ic:iDropDownList ID="ddlRoomType" runat="server" LookupCat="FACTYPE" /></div>
<div>Campus <asp:TextBox ID="txtCampus" runat="server" /></div>
<div>Level <asp:TextBox ID="txtBlock" runat="server" /></div>
<div><asp:RequiredFieldValidator ID="rfcCampus" runat="server" ControlToValidate="txtCampus" ErrorMessage="The field 'Campus' is required" EnableClientScript="false" /></div>
<div>Seating capacity (lesson) <asp:TextBox ID="txtCapacity" runat="server" /></div>
<div>Details <asp:TextBox ID="txtDetails" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Approve bookings automatically <asp:RadioButtonList ID="rblAutoApproval" runat="server" RepeatDirection="Horizontal">
<asp:ListItem Value="1">Yes</asp:ListItem>
<asp:ListItem Value="0" Selected="True">No</asp:ListItem>
</asp:RadioButtonList></div>
<div><asp:CheckBox ID="cbxBKNotification" runat="server" Text="Booking notification" /></div>
<div>Owner <ict:iContactPickerACTB ID="txtRoleID" runat="server" /></div>
<div>Status <ic:iDropDownList ID="ddlStatus" runat="server" LookupCat="FACSTAT" /></div>
<div>Who may book <igwas:TargetPickerTextBox ID="txtTarget" runat="server" /></div>
<div>Administered by <igwas:TargetPickerTextBox ID="txtAdminTarget" runat="server" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:ValidationSummary ID="vsThisPage" runat="server" EnableClientScript="false" /></div>
<div><asp:Button ID="btnSubmit" runat="server" Text="Save" /></div>
<div><ic:SingleClickConfirmationButton ID="btnClose" runat="server" Text="Close" CausesValidation="false" ConfirmationMessage="Close without saving?" /></div>
<div>Move to facility ID <asp:TextBox ID="txtAFacID" runat="server" /></div>
<div><asp:Button ID="btnTransfer" runat="server" Text="Transfer checked assets" CausesValidation="false" /></div>
<div><asp:Label ID="lblAError" runat="server" /></div>
<div><asp:DataGrid ID="dgAssets" runat="server" AutoGenerateColumns="false" DataKeyField="AssetID" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="cbxSelectAll" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="cbxSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Asset" HeaderText="Asset" SortExpression="Asset" />
<asp:BoundColumn DataField="AssetType" HeaderText="Type" SortExpression="AssetType" />
<asp:BoundColumn DataField="Item" HeaderText="Item" SortExpression="Item" />
<asp:BoundColumn DataField="Details" HeaderText="Details" />
<asp:BoundColumn DataField="Description" HeaderText="Status" SortExpression="LKS.Description" />
</Columns>
</asp:DataGrid></div>

</form>
</body>
</html>
