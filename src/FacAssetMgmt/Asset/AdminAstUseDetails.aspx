<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminAstUseDetails" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminAstUseDetails</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnCancel" runat="server" Text="Close" OnClientClick="self.close();return false;" /></div>
<div><asp:Label ID="lblTitle" runat="server" /></div>
<div><asp:Label ID="lblUser" runat="server" /></div>
<div><asp:Label ID="lblDateOut" runat="server" /></div>
<div><asp:Label ID="lblDateIn" runat="server" /></div>
<div><asp:Label ID="lblDateDue" runat="server" /></div>
<div><asp:Label ID="lblLoanComments" runat="server" /></div>
<div><asp:Label ID="lblNoRecords" runat="server" /></div>
<div><asp:Panel ID="pnlBookings" runat="server" /></div>
<div><asp:Label ID="lblFrom" runat="server" /></div>
<div><asp:Label ID="lblTo" runat="server" /></div>
<div><asp:Label ID="lblReqOn" runat="server" /></div>
<div><asp:Label ID="lblReqComments" runat="server" /></div>
<div><asp:Label ID="lblStatus" runat="server" /></div>
<div><asp:Label ID="lblAdminComments" runat="server" /></div>
<div><asp:Label ID="lblProcOn" runat="server" /></div>

</form>
</body>
</html>
