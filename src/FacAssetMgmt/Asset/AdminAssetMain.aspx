<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminAssetMain" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminAssetMain</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnRefresh" runat="server" Text="Refresh" /></div>
<div><ic:iDropDownList ID="cmbAstType" runat="server" AutoPostBack="true" LookupCat="ASTTYPE" /></div>
<div><ic:iDropDownList ID="cmbAstStatus" runat="server" AutoPostBack="true" LookupCat="ASTSTAT" /></div>
<div><asp:DataGrid ID="DataGrid1" runat="server" AllowSorting="true" /></div>

</form>
</body>
</html>
