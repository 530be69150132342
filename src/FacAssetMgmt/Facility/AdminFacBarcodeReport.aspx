<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacBarcodeReport" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminFacBarcodeReport</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:DataGrid ID="DataGrid1" runat="server" /></div>

</form>
</body>
</html>
