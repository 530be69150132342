<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.FacilityReport" %>
<!DOCTYPE html>
<html>
<head>
<title>FacilityReport</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><ic:SkinResource ID="sr1" runat="server" /></div>
<div><asp:Label ID="lblrpt" runat="server" /></div>
<div><asp:Label ID="lbldatefrom" runat="server" /></div>
<div><asp:TextBox ID="txtdatefrom" runat="server" /></div>
<div><asp:Label ID="lbldateto" runat="server" /></div>
<div><asp:TextBox ID="txtdateto" runat="server" /></div>
<div><asp:Button ID="btnGen" runat="server" Text="Generate" /></div>
<div><input type="hidden" id="RID" runat="server" value="FACUSE" /></div>
<div><iframe id="rptframe" runat="server" width="100%" height="600"></iframe></div>

</form>
</body>
</html>
