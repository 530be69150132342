<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacUseDetails" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminFacUseDetails</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label ID="lblTitle" runat="server" /></div>
<div>User: <asp:Label ID="lblUser" runat="server" /></div>
<div>Checked in: <asp:Label ID="lblChkInDate" runat="server" /></div>
<div>Checked out: <asp:Label ID="lblChkOutDate" runat="server" /></div>
<div>Due: <asp:Label ID="lblDateDue" runat="server" /></div>
<div>Comments: <asp:Label ID="lblUseComments" runat="server" /></div>
<div><asp:Label ID="lblNoRecords" runat="server" Text="No booking for this use." /></div>
<asp:Panel ID="pnlBookings" runat="server">
<div>Booked from: <asp:Label ID="lblFrom" runat="server" /></div>
<div>Booked to: <asp:Label ID="lblTo" runat="server" /></div>
<div>Requested on: <asp:Label ID="lblReqOn" runat="server" /></div>
<div>Request comments: <asp:Label ID="lblReqComments" runat="server" /></div>
<div>Booking status: <asp:Label ID="lblStatus" runat="server" /></div>
<div>Processed on: <asp:Label ID="lblProcOn" runat="server" /></div>
<div>Admin comments: <asp:Label ID="lblAdminComments" runat="server" /></div>
</asp:Panel>
<div><asp:Button ID="btnCancel" runat="server" Text="Close" OnClientClick="self.close();return false;" /></div>

</form>
</body>
</html>
