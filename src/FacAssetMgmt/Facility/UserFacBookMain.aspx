<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.UserFacBookMain" %>
<!DOCTYPE html>
<html>
<head>
<title>UserFacBookMain</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:DataGrid ID="DataGrid1" runat="server" /></div>
<div><asp:RadioButtonList ID="rblResolution" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
<asp:ListItem Value="H">Hour</asp:ListItem>
<asp:ListItem Value="D" Selected="True">Day</asp:ListItem>
<asp:ListItem Value="WW">Week</asp:ListItem>
<asp:ListItem Value="M">Month</asp:ListItem>
</asp:RadioButtonList></div>
<div><date:DateTextBox ID="dtFrom" runat="server" AutoPostBack="true" /></div>
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>
<div><asp:DropDownList ID="cmbSort" runat="server" AutoPostBack="true">
<asp:ListItem Value="B" Selected="True">Booking date</asp:ListItem>
<asp:ListItem Value="R">Request date</asp:ListItem>
<asp:ListItem Value="I">Booking ID</asp:ListItem>
</asp:DropDownList></div>
<div><asp:DropDownList ID="cmbStatus" runat="server" AutoPostBack="true">
<asp:ListItem Value="" Selected="True">All</asp:ListItem>
<asp:ListItem Value="P">Pending</asp:ListItem>
<asp:ListItem Value="A">Approved</asp:ListItem>
<asp:ListItem Value="D">Denied</asp:ListItem>
<asp:ListItem Value="C">Cancelled</asp:ListItem>
</asp:DropDownList></div>
<div><asp:RadioButtonList ID="rblViewRecords" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
<asp:ListItem Value="A" Selected="True">All visible bookings</asp:ListItem>
<asp:ListItem Value="M">My bookings only</asp:ListItem>
</asp:RadioButtonList></div>
<div><ic:iDropDownList ID="cmbFacType" runat="server" AutoPostBack="true" LookupCat="FACTYPE" /></div>

</form>
</body>
</html>
