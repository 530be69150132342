<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FacBookCalendarView_HOPE" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>FacBookCalendarView_HOPE</title>
<asp:Literal ID="LitCss" runat="server" />
<script type="text/javascript">
function RefreshSchedule() { document.getElementById('hRefresh').value = '1'; __doPostBack('ReloadSchd', ''); }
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
<div id="divCtrls" runat="server">
<div><asp:RadioButtonList ID="rblCalView" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
<asp:ListItem Value="F" Selected="True">Facilities I administer</asp:ListItem>
<asp:ListItem Value="B">Facilities and bookings</asp:ListItem>
</asp:RadioButtonList></div>
<div><asp:CheckBox ID="cbxShowPending" runat="server" AutoPostBack="true" Text="Show pending" /></div>
<div><asp:Label ID="lblShowPending" runat="server" /></div>
<div><telerik:RadDatePicker ID="txtDate" runat="server" AutoPostBack="true" /></div>
<div><asp:LinkButton ID="lbnPrev" runat="server" Text="&lt; Prev" /></div>
<div><asp:LinkButton ID="lbnToday" runat="server" Text="Today" /></div>
<div><asp:LinkButton ID="lbnNext" runat="server" Text="Next &gt;" /></div>
</div>
<div><div id="divPrintHelp" runat="server" ></div></div>
<div><telerik:RadScheduler ID="rsBookings" runat="server" DataSourceID="FABookingsDataSource" DataKeyField="FacilityBookingID" DataSubjectField="FacTime" DataStartField="DateFrom" DataEndField="DateTo" SelectedView="DayView" DayStartTime="07:00:00" DayEndTime="22:00:00" AllowInsert="false">
<ResourceTypes>
<telerik:ResourceType Name="Facility" ForeignKeyField="FacilityID" KeyField="FacilityID" TextField="Facility" DataSourceID="RoomsDataSource" />
</ResourceTypes>
</telerik:RadScheduler></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
