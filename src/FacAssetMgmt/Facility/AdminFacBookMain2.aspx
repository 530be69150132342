<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacBookMain2" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminFacBookMain2</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:DataGrid ID="DataGrid1" runat="server" /></div>
<div><asp:Label ID="lblTitle" runat="server" /></div>
<div><date:DateTextBox ID="dtFrom" runat="server" AutoPostBack="true" /></div>
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>
<div><asp:Label ID="lblResultMsg" runat="server" /></div>
<div><ic:iDropDownList ID="cmbFacType" runat="server" AutoPostBack="true" LookupCat="FACTYPE" /></div>

</form>
</body>
</html>
