<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FAConfirmation" %>
<!DOCTYPE html>
<html>
<head>
<title>FAConfirmation</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label ID="lblTitle" runat="server" /></div>
<div><asp:Button ID="btnUpdate" runat="server" Text="Confirm" /></div>
<div><asp:Button ID="btnCancel" runat="server" Text="Cancel" CausesValidation="false" /></div>
<div><asp:TextBox ID="txtComments" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><asp:Label ID="lblMsg" runat="server" /></div>
<div><asp:Label ID="lblData" runat="server" /></div>
<div><asp:ValidationSummary ID="ValidationSummary1" runat="server" EnableClientScript="false" /></div>
<div><asp:TextBox ID="txtFee" runat="server" /></div>
<div><asp:TextBox ID="txtDeposit" runat="server" /></div>
<div><asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtFee" Type="Double" MinimumValue="0" MaximumValue="1000000" ErrorMessage="Invalid fee" EnableClientScript="false" /></div>
<div><asp:Label ID="lblFee" runat="server" /></div>
<div><date:DateTextBox ID="dtDate" runat="server" /></div>
<div><date:TimeOfDayTextBox ID="dtTime" runat="server" xDateTextBoxID="dtDate" /></div>
<div><asp:Label ID="lblDate" runat="server" /></div>
<div><asp:CustomValidator ID="cValidator" runat="server" EnableClientScript="false" ErrorMessage="*" Display="Dynamic" /></div>
<div><asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtDeposit" Type="Double" MinimumValue="0" MaximumValue="1000000" ErrorMessage="Invalid deposit" EnableClientScript="false" /></div>
<div><asp:Label ID="lblDeposit" runat="server" /></div>
<div><asp:Label ID="lblDetails" runat="server" /></div>

</form>
</body>
</html>
