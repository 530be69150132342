<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AMLDownload" %>
<!DOCTYPE html>
<html>
<head>
<title>AMLDownload</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:DataGrid ID="dgBookings" runat="server" /></div>

</form>
</body>
</html>
