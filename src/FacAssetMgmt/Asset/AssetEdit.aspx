<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AssetEdit" %>
<!DOCTYPE html>
<html>
<head>
<title>AssetEdit</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div>Asset code <asp:TextBox ID="txtAssetID" runat="server" /></div>
<div>Asset type <ic:iDropDownList ID="ddlAssetType" runat="server" LookupCat="ASTTYPE" /></div>
<div>Item <asp:TextBox ID="txtItem" runat="server" /></div>
<div>Details <asp:TextBox ID="txtDetails" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Unit cost <asp:TextBox ID="txtUnitCost" runat="server" /></div>
<div>PO no <asp:TextBox ID="txtPORef" runat="server" /></div>
<div>PO date <date:DateTextBox ID="txtPODate" runat="server" /></div>
<div>Location <asp:TextBox ID="txtFacilityID" runat="server" /> <asp:CustomValidator ID="cvFacID" runat="server" EnableClientScript="false" ErrorMessage="No facility has that name" Display="Dynamic" /></div>
<div>Supplier <ict:iContactPickerACTB ID="txtRoleID" runat="server" /></div>
<div>Remarks <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Labels to print <asp:TextBox ID="txtPrintQty" runat="server" /></div>
<div>Status <ic:iDropDownList ID="ddlStatus" runat="server" LookupCat="ASTSTAT" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:ValidationSummary ID="vsThisPage" runat="server" EnableClientScript="false" /></div>
<div><asp:Button ID="btnSubmit" runat="server" Text="Save" /></div>
<div><ic:SingleClickConfirmationButton ID="btnClose" runat="server" Text="Close" CausesValidation="false" ConfirmationMessage="Close without saving?" /></div>

</form>
</body>
</html>
