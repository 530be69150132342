<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FacilityPicker" %>
<!DOCTYPE html>
<html>
<head>
<title>FacilityPicker</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Button ID="btnCancel" runat="server" Text="Cancel" /></div>
<div><asp:Label ID="lblNoRecords" runat="server" /></div>
<div><asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:TemplateColumn HeaderText=""><ItemTemplate><asp:LinkButton ID="lnkBtn" runat="server" CommandName="Select" /></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid></div>
<div><asp:LinkButton ID="lnkDefault" runat="server" Text="Save as default" /></div>
<div><asp:DropDownList ID="cmbAlpha" runat="server" AutoPostBack="true">
<asp:ListItem Value="">All</asp:ListItem>
<asp:ListItem Value="A">A</asp:ListItem>
<asp:ListItem Value="B">B</asp:ListItem>
<asp:ListItem Value="C">C</asp:ListItem>
<asp:ListItem Value="D">D</asp:ListItem>
<asp:ListItem Value="E">E</asp:ListItem>
<asp:ListItem Value="F">F</asp:ListItem>
<asp:ListItem Value="G">G</asp:ListItem>
<asp:ListItem Value="H">H</asp:ListItem>
<asp:ListItem Value="I">I</asp:ListItem>
<asp:ListItem Value="J">J</asp:ListItem>
<asp:ListItem Value="K">K</asp:ListItem>
<asp:ListItem Value="L">L</asp:ListItem>
<asp:ListItem Value="M">M</asp:ListItem>
<asp:ListItem Value="N">N</asp:ListItem>
<asp:ListItem Value="O">O</asp:ListItem>
<asp:ListItem Value="P">P</asp:ListItem>
<asp:ListItem Value="Q">Q</asp:ListItem>
<asp:ListItem Value="R">R</asp:ListItem>
<asp:ListItem Value="S">S</asp:ListItem>
<asp:ListItem Value="T">T</asp:ListItem>
<asp:ListItem Value="U">U</asp:ListItem>
<asp:ListItem Value="V">V</asp:ListItem>
<asp:ListItem Value="W">W</asp:ListItem>
<asp:ListItem Value="X">X</asp:ListItem>
<asp:ListItem Value="Y">Y</asp:ListItem>
<asp:ListItem Value="Z">Z</asp:ListItem>
<asp:ListItem Value="0">0</asp:ListItem>
<asp:ListItem Value="1">1</asp:ListItem>
<asp:ListItem Value="2">2</asp:ListItem>
<asp:ListItem Value="3">3</asp:ListItem>
<asp:ListItem Value="4">4</asp:ListItem>
<asp:ListItem Value="5">5</asp:ListItem>
<asp:ListItem Value="6">6</asp:ListItem>
<asp:ListItem Value="7">7</asp:ListItem>
<asp:ListItem Value="8">8</asp:ListItem>
<asp:ListItem Value="9">9</asp:ListItem>
</asp:DropDownList></div>
<div><date:TimeOfDayTextBox ID="dtTimeTo" runat="server" xDateTextBoxID="dtTo" /></div>
<div><date:DateTextBox ID="dtTo" runat="server" AutoPostBack="true" /></div>
<div><asp:Label ID="lblTo" runat="server" /></div>
<div><date:TimeOfDayTextBox ID="dtTimeFrom" runat="server" xDateTextBoxID="dtFrom" /></div>
<div><date:DateTextBox ID="dtFrom" runat="server" AutoPostBack="true" /></div>
<div><asp:Label ID="lblFrom" runat="server" /></div>
<div><ic:iDropDownList ID="cmbType" runat="server" AutoPostBack="true" LookupCat="FACTYPE" /></div>
<div><asp:Label ID="lblTitle" runat="server" /></div>
<div><asp:CheckBox ID="chkAvail" runat="server" AutoPostBack="true" Text="Available only" /></div>

</form>
</body>
</html>
