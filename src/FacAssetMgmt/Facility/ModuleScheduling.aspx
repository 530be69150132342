<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.ModuleScheduling" %>
<!DOCTYPE html>
<html>
<head>
<title>ModuleScheduling</title>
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
<div><asp:Label ID="lblError" runat="server" /></div>
<div><ic:iDropDownList ID="ddlModule" runat="server" AutoPostBack="true" /></div>
<div><ic:iDropDownList ID="ddlRun" runat="server" AutoPostBack="true" /></div>
<div><asp:RadioButtonList ID="rblClass" runat="server" AutoPostBack="true" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div>
<div><asp:LinkButton ID="lbReset" runat="server" Text="Reset" /></div>
<div><asp:Label ID="lblModRemarks" runat="server" /></div>
<div><asp:Label ID="lblSchedRemarks" runat="server" /></div>
<div><asp:Label ID="lbl1" runat="server" /></div>
<div><asp:Button ID="btnAddSched" runat="server" Text="Add schedule" /></div>
<div><asp:Button ID="btnAssign" runat="server" Text="Assign facility" /></div>
<div><asp:Button ID="btnExport" runat="server" Text="Export" /></div>
<div><asp:Label ID="lbl2" runat="server" /></div>
<div><ic:SingleClickConfirmationButton ID="scbtnUnassign" runat="server" Text="Unassign checked" ConfirmationMessage="Unassign the facility of the checked bookings?" /></div>
<div><ic:SingleClickConfirmationButton ID="scbtnDel" runat="server" Text="Delete/cancel checked" ConfirmationMessage="Delete or cancel the checked bookings?" /></div>
<div><ic:SingleClickConfirmationButton ID="scbtnChgFTnCap" runat="server" Text="Change type/capacity of checked" ConfirmationMessage="Change the facility type and capacity of the checked bookings?" /></div>
<div><ic:iDropDownList ID="ddlRoomType" runat="server" /></div>
<div><asp:TextBox ID="txtCapacity" runat="server" /></div>
<div><asp:DataGrid ID="dgBookings" runat="server" AutoGenerateColumns="false" DataKeyField="FacilityBookingID" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><HeaderTemplate><asp:CheckBox ID="cbxSelectAll" runat="server" /></HeaderTemplate><ItemTemplate><asp:CheckBox ID="cbxSelect" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="FacilityBookingID" HeaderText="ID" SortExpression="FacilityBookingID" />
<asp:BoundColumn DataField="DateFrom" HeaderText="Date" SortExpression="DateFrom" DataFormatString="{0:d MMM yyyy}" />
<asp:BoundColumn DataField="BookingDay" HeaderText="Day" SortExpression="BookingDay" />
<asp:BoundColumn DataField="BookingTime" HeaderText="Time" SortExpression="DateFrom" />
<asp:BoundColumn DataField="LessonType" HeaderText="Lesson type" SortExpression="LessonType" />
<asp:BoundColumn DataField="Requestor" HeaderText="Requestor" SortExpression="Requestor" />
<asp:BoundColumn DataField="RequestComments" HeaderText="Remarks" />
<asp:BoundColumn DataField="Equipment" HeaderText="Equipment" />
<asp:BoundColumn DataField="FacilityType" HeaderText="Facility type" SortExpression="FacilityType" />
<asp:BoundColumn DataField="Capacity" HeaderText="Capacity" SortExpression="Capacity" />
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="Facility" />
<asp:TemplateColumn HeaderText="Conflicts"><ItemTemplate><%# Eval("Conflicts") %> <igwas:RedirectLinkButton ID="rlbConflicts" runat="server" Text="" URL="" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Comments" HeaderText="Comments" />
<asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="Status" />
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="lbnEdit" runat="server" CommandName="EditCommand" CommandArgument='<%# Eval("BookingType") %>' Text="Edit" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>
<div><asp:Label ID="lblInfo" runat="server" /></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
