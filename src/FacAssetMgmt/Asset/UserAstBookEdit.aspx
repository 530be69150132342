<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.UserAstBookEdit" %>
<!DOCTYPE html>
<html>
<head>
<title>UserAstBookEdit</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnCancelRequest" runat="server" Text="Cancel request" /></div>
<div><asp:Button ID="btnUpdate" runat="server" Text="Submit" /></div>
<div><asp:Button ID="btnRevert" runat="server" Text="Revert" CausesValidation="false" /></div>
<div><asp:Button ID="btnCancel" runat="server" Text="Back" CausesValidation="false" /></div>
<div><asp:Label ID="lblLocked" runat="server" /></div>
<div><asp:ValidationSummary ID="ValidationSummary1" runat="server" EnableClientScript="false" /></div>
<div><asp:Label ID="lblComments" runat="server" /></div>
<div><asp:Label ID="lblProcessedDate" runat="server" /></div>
<div><asp:Label ID="lblProcessedBy" runat="server" /></div>
<div><asp:Label ID="lblStatus" runat="server" /></div>
<div><asp:TextBox ID="txtBookComments" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><date:TimeOfDayTextBox ID="dtTimeTo" runat="server" xDateTextBoxID="dtTo" /></div>
<div><date:DateTextBox ID="dtTo" runat="server" /></div>
<div><asp:Label ID="lblErr" runat="server" /></div>
<div><date:TimeOfDayTextBox ID="dtTimeFrom" runat="server" xDateTextBoxID="dtFrom" /></div>
<div><date:DateTextBox ID="dtFrom" runat="server" /></div>
<div><asp:CustomValidator ID="cValidate" runat="server" EnableClientScript="false" ErrorMessage="*" Display="Dynamic" /></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="cmbAsset" ErrorMessage="The field 'Asset' is required" EnableClientScript="false" /></div>
<div><asp:Label ID="lblReqDate" runat="server" /></div>
<div><asp:Label ID="lblReqBy" runat="server" /></div>
<div><asp:Label ID="lblAstBookID" runat="server" /></div>
<div><asp:Label ID="lblTitle" runat="server" /></div>
<div><ic:iDropDownList ID="cmbAsset" runat="server" /></div>

</form>
</body>
</html>
