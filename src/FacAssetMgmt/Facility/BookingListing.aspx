<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.BookingListing" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>BookingListing</title>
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
function AskComments(question) {
  var h = document.getElementById('hApprovalComments'), c = prompt(question, h.value);
  if (c === null) return false;
  h.value = c;
  return true;
}
function ExportList() {
  function v(id) { var e = document.getElementById(id); return e ? encodeURIComponent(e.value) : ''; }
  window.location = 'ExportFacStatus.ashx?DS=' + v('txtDateStart') + '&DE=' + v('txtDateEnd') + '&R=' + v('txtRequestor') +
    '&F=' + v('txtFacID') + '&FT=' + v('ddlRoomType') + '&S=' + v('ddlStatus') + '&BT=' + v('txtTitle') +
    '&PS=' + v('txtProcessedStart') + '&PE=' + v('txtProcessedEnd') + '&FN=BookStatusRpt';
}
</script>
</head>
<body>
<form id="form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<div><asp:LinkButton ID="lbnPendBK" runat="server" Text="PendBK" /></div>
<div><asp:LinkButton ID="lbnApproveBK" runat="server" Text="ApproveBK" /></div>
<div><asp:LinkButton ID="lbnCancelledBK" runat="server" Text="CancelledBK" /></div>
<div><igwas:RedirectLinkButton ID="rlb" runat="server" Text="New booking" URL="BookingRequestForm.aspx" PopupWidth="800" PopupHeight="630" /></div>
<div>Requestor <asp:TextBox ID="txtRequestor" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>From <telerik:RadDatePicker ID="txtDateStart" runat="server" /></div>
<div>To <telerik:RadDatePicker ID="txtDateEnd" runat="server" /></div>
<div>Facility <asp:TextBox ID="txtFacID" runat="server" /></div>
<div>Facility type <ic:iDropDownList ID="ddlRoomType" runat="server" /></div>
<div>Status <ic:iDropDownList ID="ddlStatus" runat="server" LookupCat="FBStatus" /></div>
<div>Title <asp:TextBox ID="txtTitle" runat="server" /></div>
<div>Processed from <telerik:RadDatePicker ID="txtProcessedStart" runat="server" /></div>
<div>Processed to <telerik:RadDatePicker ID="txtProcessedEnd" runat="server" /></div>
<div><ic:SingleClickButton ID="btnGenerate" runat="server" Text="Search" /></div>
<div><a href="#" onclick="ExportList();return false;">Export to Excel</a></div>
<div><asp:Label ID="lblNoRecords" runat="server" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><ic:SingleClickConfirmationButton ID="btnApproveChecked" runat="server" Text="Approve checked" ConfirmationMessage="Approve the checked bookings?" /></div>
<div><ic:SingleClickConfirmationButton ID="btnRejectChecked" runat="server" Text="Reject checked" OnClientClick="if (!AskComments('Reject the checked bookings? Comments:')) return false;" /></div>
<div><ic:SingleClickConfirmationButton ID="btnCancelChecked" runat="server" Text="Cancel checked" ConfirmationMessage="Cancel the checked bookings?" /></div>
<div><ic:SingleClickConfirmationButton ID="btnCancelEmailChecked" runat="server" Text="Cancel e-mail of checked" ConfirmationMessage="Cancel the pending e-mail of the checked bookings?" /></div>
<div><ic:SingleClickConfirmationButton ID="btnSendEmail" runat="server" Text="Send e-mail notifications" ConfirmationMessage="Send the pending e-mail notifications?" /></div>
<div><ic:SingleClickConfirmationButton ID="btnDeleteChecked" runat="server" Text="Delete checked" ConfirmationMessage="Delete the checked bookings?" /></div>
<div>Assign to <ic:iDropDownList ID="ddlFac" runat="server" /></div>
<div><ic:SingleClickConfirmationButton ID="btnAssignChecked" runat="server" Text="Assign checked to facility" ConfirmationMessage="Assign the checked bookings to the chosen facility?" /></div>
<div><input type="hidden" id="hApprovalComments" runat="server" /></div>
<div><asp:Panel ID="pnlPaging" runat="server">
<asp:LinkButton ID="FirstPage" runat="server" Text="First" />
<asp:PlaceHolder ID="phPreviousPage" runat="server" />
<asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="NextPage" runat="server" Text="Next" />
<asp:LinkButton ID="LastPage" runat="server" Text="Last" />
<asp:Label ID="lblTotalPages" runat="server" />
</asp:Panel></div>
<div><asp:Panel ID="pnBookings" runat="server" /></div>
<div><asp:DataGrid ID="dgBookings" runat="server" AutoGenerateColumns="false" DataKeyField="FacilityBookingID" PageSize="20" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="cbxSelectAll" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="cbxSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="FacilityBookingID" HeaderText="ID" SortExpression="FB.FacilityBookingID" />
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="F.Facility" />
<asp:BoundColumn DataField="BookingTitle" HeaderText="Title" SortExpression="FB.BookingTitle" />
<asp:TemplateColumn HeaderText="Date" SortExpression="FB.DateFrom"><ItemTemplate><%# Eval("DateFrom", "{0:d MMM yyyy}") %> <asp:Literal ID="litBookingFromTill" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Requestor" HeaderText="Requestor" SortExpression="RQ.DispName" />
<asp:BoundColumn DataField="RequestComments" HeaderText="Remarks" />
<asp:BoundColumn DataField="EquipmentRequest" HeaderText="Equipment" />
<asp:BoundColumn DataField="Comments" HeaderText="Admin comments" />
<asp:BoundColumn DataField="RequestDate" HeaderText="Requested" SortExpression="FB.RequestDate" DataFormatString="{0:d MMM yyyy HH:mm}" />
<asp:BoundColumn DataField="ModifiedPerson" HeaderText="Last modified by" />
<asp:BoundColumn DataField="ProcessedDate" HeaderText="Processed" SortExpression="FB.ProcessedDate" DataFormatString="{0:d MMM yyyy HH:mm}" />
<asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="FB.ApprovalStatus" />
<asp:BoundColumn DataField="EmailNotification" HeaderText="E-mail" />
<asp:BoundColumn DataField="Conflicts" HeaderText="Conflicts" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><a href="#" onclick="window.open('BookingRequestForm.aspx?BKID=<%# Eval("FacilityBookingID") %>','Edit<%# Eval("FacilityBookingID") %>','width=800,height=630,resizable=yes,scrollbars=yes');return false;">Edit</a></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
