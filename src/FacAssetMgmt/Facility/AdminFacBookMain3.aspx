<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacBookMain3" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>AdminFacBookMain3</title>
<asp:Literal ID="LitCss" runat="server" />
</head>
<body>
<form id="form1" runat="server">
<div><telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" /></div>
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<div><asp:SqlDataSource ID="FABookingsDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:FacAssetMgmt %>" ProviderName="System.Data.SqlClient" /></div>
<div><asp:SqlDataSource ID="RoomsDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:FacAssetMgmt %>" ProviderName="System.Data.SqlClient" /></div>
<div><asp:SqlDataSource ID="ComboxDataSource" runat="server" ConnectionString="<%$ ConnectionStrings:FacAssetMgmt %>" ProviderName="System.Data.SqlClient" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:Label ID="lblInfo" runat="server" /></div>
<div><ic:iDropDownList ID="iddlCategory" runat="server" AutoPostBack="true" /></div>
<div><ic:iDropDownList ID="iddlLocation" runat="server" AutoPostBack="true" /></div>
<div><ic:iDropDownList ID="iddlLevel" runat="server" AutoPostBack="true" /></div>
<div><asp:Button ID="btnExportExl" runat="server" Text="Export to Excel" /></div>
<div><telerik:RadScheduler ID="rsBookings" runat="server" DataSourceID="FABookingsDataSource" DataKeyField="FacilityBookingID" DataSubjectField="RequestComments" DataStartField="DateFrom" DataEndField="DateTo" SelectedView="DayView" DayStartTime="07:00:00" DayEndTime="22:00:00" AllowInsert="true" AllowEdit="true" AllowDelete="true">
<ResourceTypes>
<telerik:ResourceType Name="Facility" ForeignKeyField="FacilityID" KeyField="FacilityID" TextField="Facility" DataSourceID="RoomsDataSource" />
</ResourceTypes>
</telerik:RadScheduler></div>

</form>
</body>
</html>
