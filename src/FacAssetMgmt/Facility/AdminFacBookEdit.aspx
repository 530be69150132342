<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacBookEdit" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminFacBookEdit</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnRevert" runat="server" Text="Revert" CausesValidation="false" /></div>
<div><asp:Button ID="btnCancel" runat="server" Text="Back" CausesValidation="false" /></div>
<div><asp:ValidationSummary ID="ValidationSummary1" runat="server" EnableClientScript="false" /></div>
<div><asp:Label ID="lblProcessedBy" runat="server" /></div>
<div><asp:Label ID="lblStatus" runat="server" /></div>
<div><asp:TextBox ID="txtBookComments" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><date:TimeOfDayTextBox ID="dtTimeTo" runat="server" xDateTextBoxID="dtTo" /></div>
<div><date:DateTextBox ID="dtTo" runat="server" /></div>
<div><asp:Label ID="lblErr" runat="server" /></div>
<div><date:TimeOfDayTextBox ID="dtTimeFrom" runat="server" xDateTextBoxID="dtFrom" /></div>
<div><date:DateTextBox ID="dtFrom" runat="server" /></div>
<div><ic:iDropDownList ID="cmbFacility" runat="server" /></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="cmbFacility" ErrorMessage="The field 'Facility' is required" EnableClientScript="false" /></div>
<div><asp:Label ID="lblFacBookID" runat="server" /></div>
<div><date:DateTextBox ID="dtReq" runat="server" /></div>
<div><asp:Button ID="btnDeny" runat="server" Text="Deny" /></div>
<div><asp:Button ID="btnApprove" runat="server" Text="Approve" /></div>
<div><asp:TextBox ID="txtStaffComments" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><asp:Label ID="lblErr2" runat="server" /></div>
<div><asp:Label ID="lblErr3" runat="server" /></div>
<div><asp:CustomValidator ID="cValidate" runat="server" EnableClientScript="false" ErrorMessage="*" Display="Dynamic" /></div>
<div><asp:Label ID="lblProcessedDate" runat="server" /></div>
<div><date:TimeOfDayTextBox ID="dtTimeReq" runat="server" xDateTextBoxID="dtReq" /></div>
<div><igwas:PersonPickerTextBox ID="txtReqBy" runat="server" /></div>
<div><asp:Label ID="lblErr4" runat="server" /></div>
<div><asp:Label ID="Label1" runat="server" /></div>

</form>
</body>
</html>
