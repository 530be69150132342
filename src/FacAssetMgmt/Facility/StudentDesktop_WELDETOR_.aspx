<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.StudentDesktop_WELDETOR_" %>
<!DOCTYPE html>
<html>
<head>
<title>StudentDesktop_WELDETOR_</title>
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
</script>
</head>
<body>
<form id="form1" runat="server">
<div><telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" /></div>
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<div><asp:Label ID="txtName" runat="server" /></div>
<div>Approved: <asp:Label ID="lblApprovedBookings" runat="server" /></div>
<div><asp:LinkButton ID="lbnApproveBK" runat="server" Text="ApproveBK" /></div>
<div>Pending: <asp:Label ID="lblPendingBookings" runat="server" /></div>
<div><asp:LinkButton ID="lbnPendBK" runat="server" Text="PendBK" /></div>
<div><igwas:RedirectLinkButton ID="btnNewBooking" runat="server" Text="New booking" URL="BookingRequestForm.aspx" PopupWidth="800" PopupHeight="630" /></div>
<div><igwas:RedirectLinkButton ID="btnNewOvernightBooking" runat="server" Text="New overnight booking" URL="BookingRequestForm.aspx?BKType=B" PopupWidth="800" PopupHeight="630" /></div>
<div>From <telerik:RadDatePicker ID="txtDateStart" runat="server" /></div>
<div>To <telerik:RadDatePicker ID="txtDateEnd" runat="server" /></div>
<div>Status <ic:iDropDownList ID="ddlStatus" runat="server" LookupCat="FBStatus" /></div>
<div><asp:Button ID="btnGenerate" runat="server" Text="Search" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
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
<asp:TemplateColumn HeaderText="Date" SortExpression="FB.DateFrom"><ItemTemplate><%# Eval("DateFrom", "{0:d MMM yyyy}") %> <asp:Literal ID="litBKTime" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="F.Facility" />
<asp:BoundColumn DataField="BookingTitle" HeaderText="Title" SortExpression="FB.BookingTitle" />
<asp:BoundColumn DataField="RequestComments" HeaderText="Remarks" />
<asp:BoundColumn DataField="Comments" HeaderText="Admin comments" />
<asp:BoundColumn DataField="Conflicts" HeaderText="Conflicts" />
<asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="LKS.Description" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><a href="#" onclick="window.open('BookingRequestForm.aspx?BKID=<%# Eval("FacilityBookingID") %>','Edit<%# Eval("FacilityBookingID") %>','width=800,height=630,resizable=yes,scrollbars=yes');return false;">Edit</a></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText=""><ItemTemplate><ic:ConfirmationLinkButton ID="lbnCancel" runat="server" CommandName="Cancel" Text="Cancel" ConfirmationMessage="Cancel this booking?" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
