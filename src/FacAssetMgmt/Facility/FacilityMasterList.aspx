<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FacilityMasterList" %>
<!DOCTYPE html>
<html>
<head>
<title>FacilityMasterList</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><igwas:RedirectLinkButton ID="rlb" runat="server" Text="Add new facility" URL="FacilityEdit.aspx" PopupWidth="800" PopupHeight="600" /></div>
<div>Facility <asp:TextBox ID="txtFacID" runat="server" /></div>
<div>Location <asp:TextBox ID="txtLocation" runat="server" /></div>
<div>Type <ic:iDropDownList ID="ddlRoomType" runat="server" LookupCat="FACTYPE" /></div>
<div>Status <ic:iDropDownList ID="ddlStatus" runat="server" LookupCat="FACSTAT" /></div>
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
<div><asp:Panel ID="pnBookings" runat="server" /></div>
<div><asp:DataGrid ID="dgBookings" runat="server" AutoGenerateColumns="false" DataKeyField="FacilityID" PageSize="20" AllowSorting="true">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><a href="#" onclick="window.open('FacilityEdit.aspx?FacID=<%# Eval("FacilityID") %>','FacEdit<%# Eval("FacilityID") %>','width=800,height=600,resizable=yes,scrollbars=yes');return false;">Edit</a></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="Facility" HeaderText="Facility" SortExpression="Facility" />
<asp:BoundColumn DataField="Location" HeaderText="Location" SortExpression="Location" />
<asp:BoundColumn DataField="FType" HeaderText="Type" SortExpression="LKT.Description" />
<asp:BoundColumn DataField="FStatus" HeaderText="Status" SortExpression="LKS.Description" />
<asp:BoundColumn DataField="Capacity" HeaderText="Capacity" SortExpression="Capacity" />
<asp:BoundColumn DataField="Details" HeaderText="Details" />
<asp:BoundColumn DataField="DispName" HeaderText="Modified by" />
<asp:BoundColumn DataField="ModifiedDate" HeaderText="Modified" SortExpression="F.ModifiedDate" DataFormatString="{0:d MMM yyyy HH:mm}" />
</Columns>
</asp:DataGrid></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
