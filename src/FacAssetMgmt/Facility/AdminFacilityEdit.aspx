<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AdminFacilityEdit" %>
<!DOCTYPE html>
<html>
<head>
<title>AdminFacilityEdit</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnUpdate" runat="server" Text="Save" /></div>
<div><asp:Button ID="btnRevert" runat="server" Text="Revert" CausesValidation="false" /></div>
<div><asp:Button ID="btnCancel" runat="server" Text="Back" CausesValidation="false" /></div>
<div><asp:ValidationSummary ID="ValidationSummary1" runat="server" EnableClientScript="false" /></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtFacility" ErrorMessage="The field 'Facility' is required" EnableClientScript="false" /></div>
<div>Facility <asp:TextBox ID="txtFacility" runat="server" /></div>
<div>Facility ID <asp:Label ID="lblFacilityID" runat="server" /></div>
<div>Facility type <ic:iDropDownList ID="cmbFacType" runat="server" LookupCat="FACTYPE" /></div>
<div>Location <asp:TextBox ID="txtLocation" runat="server" /></div>
<div><asp:CheckBox ID="chkCanAssign" runat="server" Text="Can assign" /></div>
<div><asp:CustomValidator ID="ValidateFacility" runat="server" ControlToValidate="txtFacility" EnableClientScript="false" ErrorMessage="This facility name is already used by another facility" Display="Dynamic" /></div>
<div>Status <ic:iDropDownList ID="cmbFacStatus" runat="server" LookupCat="FACSTAT" /></div>
<div><asp:CheckBox ID="chkAutoApprove" runat="server" Text="Auto approve" /></div>
<div>Last checked at (time) <date:TimeOfDayTextBox ID="dtTimeLastChecked" runat="server" xDateTextBoxID="dtLastChecked" /></div>
<div>Last checked on (date) <date:DateTextBox ID="dtLastChecked" runat="server" /></div>
<div>Details <asp:TextBox ID="txtDetails" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Who may book <igwas:TargetPickerTextBox ID="txtTarget" runat="server" /></div>
<div>Administered by <igwas:TargetPickerTextBox ID="txtAdminTarget" runat="server" /></div>
<div>Labels to print <asp:TextBox ID="txtPrintQty" runat="server" /></div>
<div><asp:Label ID="lblTitle" runat="server" /></div>

</form>
</body>
</html>
