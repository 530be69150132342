<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.AssetMasterList" %>
<!DOCTYPE html>
<html>
<head>
<title>AssetMasterList</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><igwas:RedirectLinkButton ID="rlb" runat="server" Text="Add new asset" URL="AssetEdit.aspx" PopupWidth="700" PopupHeight="600" /></div>
<div><igwas:RedirectLinkButton ID="rlbMass" runat="server" Text="Add assets from a PO" URL="MassAssetAdd.aspx" PopupWidth="900" PopupHeight="650" /></div>
<div>Asset <asp:TextBox ID="txtAssetID" runat="server" /></div>
<div>Location <asp:TextBox ID="txtFacID" runat="server" /></div>
<div>Type <ic:iDropDownList ID="ddlAssetType" runat="server" LookupCat="ASTTYPE" /></div>
<div>Status <ic:iDropDownList ID="ddlStatus" runat="server" LookupCat="ASTSTAT" /></div>
<div><asp:Button ID="btnGenerate" runat="server" Text="Search" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:Panel ID="pnlPaging" runat="server">
<asp:LinkButton ID="FirstPage" runat="server" Text="First" />
<asp:PlaceHolder ID="phPreviousPage" runat="server" />
<asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" />
<asp:LinkButton ID="NextPage" runat="server" Text="Next" />
<asp:LinkButton ID="LastPage" runat="server" Text="Last" />
<asp:Label ID="lblTotalPages" runat="server" />
</asp:Panel></div>
<div><igwas:RedirectLinkButton ID="rlbExport" runat="server" Text="Export" /></div>
<div><asp:Panel ID="pnBookings" runat="server" /></div>
<div><asp:DataGrid ID="dgBookings" runat="server" AutoGenerateColumns="false" DataKeyField="AssetID" PageSize="20" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><a href="#" onclick="window.open('AssetEdit.aspx?AstID=<%# Eval("AssetID") %>','AstEdit<%# Eval("AssetID") %>','width=700,height=600,resizable=yes,scrollbars=yes');return false;">Edit</a></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Asset" HeaderText="Asset" SortExpression="Asset" />
<asp:BoundColumn DataField="Item" HeaderText="Item" SortExpression="Item" />
<asp:BoundColumn DataField="Details" HeaderText="Details" />
<asp:BoundColumn DataField="Facility" HeaderText="Location" SortExpression="Facility" />
<asp:BoundColumn DataField="AType" HeaderText="Type" SortExpression="LKT.Description" />
<asp:BoundColumn DataField="AStatus" HeaderText="Status" SortExpression="LKS.Description" />
<asp:BoundColumn DataField="UnitCost" HeaderText="Unit cost" SortExpression="UnitCost" />
<asp:BoundColumn DataField="DisplayName" HeaderText="Supplier" />
<asp:BoundColumn DataField="Remarks" HeaderText="Remarks" />
<asp:BoundColumn DataField="DispName" HeaderText="Modified by" />
<asp:BoundColumn DataField="ModifiedDate" HeaderText="Modified" SortExpression="A.ModifiedDate" DataFormatString="{0:d MMM yyyy HH:mm}" />
</Columns>
</asp:DataGrid></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
