<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.StudentGuide_aspx" %>
<!DOCTYPE html>
<html>
<head>
<title>Student guide</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">


</form>
</body>
</html>
