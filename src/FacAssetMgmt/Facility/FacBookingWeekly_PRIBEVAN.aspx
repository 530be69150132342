<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FacBookingWeekly_PRIBEVAN" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>FacBookingWeekly_PRIBEVAN</title>
<asp:Literal ID="LitCss" runat="server" />
<script type="text/javascript">
function RefreshSchedule() { document.getElementById('hRefresh').value = '1'; __doPostBack('ReloadSchd', ''); }
function OpenBooking(sender, args) { var id = args.get_appointment().get_id(); window.open('BookingRequestForm.aspx?BKID=' + id, 'Edit' + id, 'width=800,height=630,left=' + (screen.width - 800) / 2 + ',top=' + (screen.height - 630) / 2 + ',resizable=yes,scrollbars=yes,toolbar=no,status=yes'); }
</script>
</head>
<body>
<form id="form1" runat="server">
<div><telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" /></div>
<div><telerik:RadScriptBlock ID="RadScriptBlock1" runat="server" /></div>
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<div><asp:Label ID="lblPageTitle" runat="server" /></div>
<div><asp:SqlDataSource ID="FABookingsDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:FacAssetMgmt %>" ProviderName="System.Data.SqlClient" /></div>
<div><asp:SqlDataSource ID="RoomsDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:FacAssetMgmt %>" ProviderName="System.Data.SqlClient" /></div>
<div><div id="divCtrls" runat="server" ></div></div>
<div><telerik:RadComboBox ID="rcbFacility" runat="server" AutoPostBack="true" DataTextField="Facility" DataValueField="FacilityID" /></div>
<div><asp:Label ID="lblCookieFacility" runat="server" /></div>
<div><asp:LinkButton ID="lbClearCookie" runat="server" Text="Clear saved facilities" /></div>
<div><asp:CheckBox ID="cbxShowPending" runat="server" AutoPostBack="true" Text="Show pending" /></div>
<div><asp:Label ID="lblShowPending" runat="server" /></div>
<div><telerik:RadScheduler ID="rsBookings" runat="server" OnClientAppointmentClick="OpenBooking" AllowEdit="false" DataSourceID="FABookingsDataSource" DataKeyField="FacilityBookingID" DataSubjectField="DisplayText" DataStartField="DateFrom" DataEndField="DateTo" SelectedView="WeekView" DayStartTime="07:00:00" DayEndTime="22:00:00" AllowInsert="false">
<ResourceTypes>
<telerik:ResourceType Name="Facility" ForeignKeyField="FacilityID" KeyField="FacilityID" TextField="Facility" DataSourceID="RoomsDataSource" />
</ResourceTypes>
</telerik:RadScheduler></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
