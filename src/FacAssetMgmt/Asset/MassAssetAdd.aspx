<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.MassAssetAdd" %>
<!DOCTYPE html>
<html>
<head>
<title>MassAssetAdd</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div>PO no <asp:TextBox ID="txtPORef" runat="server" /></div>
<div>PO date <date:DateTextBox ID="txtPODate" runat="server" /></div>
<div>Supplier <ict:iContactPickerACTB ID="txtRoleID" runat="server" /></div>
<div><asp:RequiredFieldValidator ID="cvAssetType" runat="server" ControlToValidate="ddlAssetType" ErrorMessage="The field 'Asset type' is required" EnableClientScript="false" /></div>
<div><asp:RequiredFieldValidator ID="rfvItem" runat="server" ControlToValidate="txtItem" ErrorMessage="The field 'Item' is required" EnableClientScript="false" /></div>
<div><asp:RequiredFieldValidator ID="rfvFacilityID" runat="server" ControlToValidate="txtFacilityID" ErrorMessage="The field 'Location' is required" EnableClientScript="false" /></div>
<div><asp:CustomValidator ID="cvFacilityID" runat="server" ErrorMessage="Invalid location" EnableClientScript="false" /></div>
<div><asp:CustomValidator ID="cvUnitCost" runat="server" ErrorMessage="Invalid unit cost" EnableClientScript="false" /></div>
<div><asp:RequiredFieldValidator ID="rfvQty" runat="server" ControlToValidate="txtQty" ErrorMessage="The field 'Quantity' is required" EnableClientScript="false" /></div>
<div><asp:CustomValidator ID="cvQty" runat="server" ErrorMessage="Invalid quantity" EnableClientScript="false" /></div>
<div>Asset type <ic:iDropDownList ID="ddlAssetType" runat="server" LookupCat="ASTTYPE" /></div>
<div>Item <asp:TextBox ID="txtItem" runat="server" /></div>
<div>Details <asp:TextBox ID="txtDetails" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Location <asp:TextBox ID="txtFacilityID" runat="server" /></div>
<div>Remarks <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Unit cost <asp:TextBox ID="txtUnitCost" runat="server" /></div>
<div>Quantity <asp:TextBox ID="txtQty" runat="server" /></div>
<div><asp:Button ID="btnAdd" runat="server" Text="Add" /></div>
<div><asp:Button ID="btnClear" runat="server" Text="Clear" CausesValidation="false" /></div>
<div><asp:DataGrid ID="dgAssets" runat="server" AutoGenerateColumns="true">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="lbnDelete" runat="server" CommandName="Delete" CausesValidation="false" Text="Remove" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>
<div><asp:DataGrid ID="dgAssetSummary" runat="server" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:ValidationSummary ID="vsThisPage" runat="server" EnableClientScript="false" /></div>
<div><asp:Button ID="btnSubmit" runat="server" Text="Save all" CausesValidation="false" /></div>
<div><ic:SingleClickConfirmationButton ID="btnClose" runat="server" Text="Close" CausesValidation="false" ConfirmationMessage="Close without saving?" /></div>

</form>
</body>
</html>
