<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.Main" %>
<!DOCTYPE html>
<html>
<head>
<title>Facility and asset management</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Panel ID="pnlAdminFac" runat="server" /></div>
<div><asp:Panel ID="pnlUserFac" runat="server" /></div>
<div><asp:Panel ID="pnlAdminAst" runat="server" /></div>
<div><asp:Panel ID="pnlUserAst" runat="server" /></div>
<div><asp:Label ID="lblUserFac" runat="server" /></div>
<div><asp:Label ID="lblAdminFac" runat="server" /></div>
<div><asp:Label ID="lblAdminAst" runat="server" /></div>
<div><asp:Label ID="lblUserAst" runat="server" /></div>
<div><asp:Literal ID="litFM1" runat="server" /></div>
<div><asp:Literal ID="litFM2" runat="server" /></div>
<div><asp:Literal ID="litFM3" runat="server" /></div>
<div><asp:Literal ID="litFM4" runat="server" /></div>
<div><asp:Literal ID="litFU1" runat="server" /></div>
<div><asp:Literal ID="litFU2" runat="server" /></div>
<div><asp:Literal ID="litAM1" runat="server" /></div>
<div><asp:Literal ID="litAM2" runat="server" /></div>
<div><asp:Literal ID="litAM3" runat="server" /></div>
<div><asp:Literal ID="litAM4" runat="server" /></div>
<div><asp:Literal ID="litAU1" runat="server" /></div>
<div><asp:Literal ID="litAU2" runat="server" /></div>

</form>
</body>
</html>
