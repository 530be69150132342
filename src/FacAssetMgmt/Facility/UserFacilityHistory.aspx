<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.UserFacilityHistory" %>
<!DOCTYPE html>
<html>
<head>
<title>UserFacilityHistory</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:DataGrid ID="DataGrid1" runat="server" AllowSorting="true" /></div>
<div><date:DateTextBox ID="dtTo" runat="server" AutoPostBack="true" /></div>
<div><date:DateTextBox ID="dtFrom" runat="server" AutoPostBack="true" /></div>
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>

</form>
</body>
</html>
