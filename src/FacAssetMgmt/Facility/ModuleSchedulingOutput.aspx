<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.ModuleSchedulingOutput" %>
<!DOCTYPE html>
<html>
<head>
<title>ModuleSchedulingOutput</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label ID="lblError" runat="server" /></div>
<div><ic:iDropDownList ID="ddlRun" runat="server" AutoPostBack="true" SQLString="SELECT DISTINCT RunCode FROM tblFAModulesLookup" /></div>
<div><date:DateTextBox ID="txtStartDate" runat="server" /></div>
<div><date:DateTextBox ID="txtEndDate" runat="server" /></div>
<div><asp:CheckBoxList ID="chkModules" runat="server" RepeatDirection="Horizontal" DataTextField="ModuleCode" DataValueField="ModuleCode" /></div>
<div><ic:SingleClickButton ID="btnGenerate" runat="server" Text="Generate" /></div>
<div><asp:Button ID="btnExport" runat="server" Text="Export CSV" /></div>
<div><asp:GridView ID="GridView1" runat="server" /></div>
<div><input type="hidden" id="hRefresh" runat="server" /></div>

</form>
</body>
</html>
