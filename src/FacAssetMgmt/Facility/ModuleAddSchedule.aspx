<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.ModuleAddSchedule" %>
<!DOCTYPE html>
<html>
<head>
<title>ModuleAddSchedule</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label ID="lblError" runat="server" /></div>
<div><div id="Div0" runat="server" >Module <asp:TextBox ID="Mod0" runat="server" /> Run <asp:TextBox ID="Run0" runat="server" /> <asp:Button ID="btnChkMod0" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses0" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div1" runat="server" visible="false">Module <asp:TextBox ID="Mod1" runat="server" /> Run <asp:TextBox ID="Run1" runat="server" /> <asp:Button ID="btnChkMod1" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses1" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div2" runat="server" visible="false">Module <asp:TextBox ID="Mod2" runat="server" /> Run <asp:TextBox ID="Run2" runat="server" /> <asp:Button ID="btnChkMod2" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses2" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div3" runat="server" visible="false">Module <asp:TextBox ID="Mod3" runat="server" /> Run <asp:TextBox ID="Run3" runat="server" /> <asp:Button ID="btnChkMod3" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses3" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div4" runat="server" visible="false">Module <asp:TextBox ID="Mod4" runat="server" /> Run <asp:TextBox ID="Run4" runat="server" /> <asp:Button ID="btnChkMod4" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses4" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div5" runat="server" visible="false">Module <asp:TextBox ID="Mod5" runat="server" /> Run <asp:TextBox ID="Run5" runat="server" /> <asp:Button ID="btnChkMod5" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses5" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div6" runat="server" visible="false">Module <asp:TextBox ID="Mod6" runat="server" /> Run <asp:TextBox ID="Run6" runat="server" /> <asp:Button ID="btnChkMod6" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses6" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div7" runat="server" visible="false">Module <asp:TextBox ID="Mod7" runat="server" /> Run <asp:TextBox ID="Run7" runat="server" /> <asp:Button ID="btnChkMod7" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses7" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div8" runat="server" visible="false">Module <asp:TextBox ID="Mod8" runat="server" /> Run <asp:TextBox ID="Run8" runat="server" /> <asp:Button ID="btnChkMod8" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses8" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><div id="Div9" runat="server" visible="false">Module <asp:TextBox ID="Mod9" runat="server" /> Run <asp:TextBox ID="Run9" runat="server" /> <asp:Button ID="btnChkMod9" runat="server" Text="Check" /> <asp:CheckBoxList ID="cblClasses9" runat="server" RepeatDirection="Horizontal" DataTextField="ClassID" DataValueField="ClassID" /></div></div>
<div><asp:Button ID="btnAddModuleClasses" runat="server" Text="Add module" /></div>
<div><asp:RadioButtonList ID="rblRepeatType" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
<asp:ListItem Value="None" Selected="True">None</asp:ListItem>
<asp:ListItem Value="Weekly">Weekly</asp:ListItem>
<asp:ListItem Value="Bi-weekly">Bi-weekly</asp:ListItem>
<asp:ListItem Value="Monthly">Monthly</asp:ListItem>
</asp:RadioButtonList></div>
<div><date:DateTextBox ID="txtStartDate" runat="server" /></div>
<div><asp:Label ID="lblEndDate" runat="server" /></div>
<div><date:DateTextBox ID="txtEndDate" runat="server" /></div>
<div><asp:Label ID="lblDays" runat="server" /></div>
<div><asp:CheckBoxList ID="cblDays" runat="server" RepeatDirection="Horizontal">
<asp:ListItem Value="1">Mon</asp:ListItem>
<asp:ListItem Value="2">Tue</asp:ListItem>
<asp:ListItem Value="3">Wed</asp:ListItem>
<asp:ListItem Value="4">Thu</asp:ListItem>
<asp:ListItem Value="5">Fri</asp:ListItem>
<asp:ListItem Value="6">Sat</asp:ListItem>
<asp:ListItem Value="7">Sun</asp:ListItem>
</asp:CheckBoxList></div>
<div><asp:DropDownList ID="ddlFromHH" runat="server">
<asp:ListItem Value="00">00</asp:ListItem>
<asp:ListItem Value="01">01</asp:ListItem>
<asp:ListItem Value="02">02</asp:ListItem>
<asp:ListItem Value="03">03</asp:ListItem>
<asp:ListItem Value="04">04</asp:ListItem>
<asp:ListItem Value="05">05</asp:ListItem>
<asp:ListItem Value="06">06</asp:ListItem>
<asp:ListItem Value="07">07</asp:ListItem>
<asp:ListItem Value="08">08</asp:ListItem>
<asp:ListItem Value="09" Selected="True">09</asp:ListItem>
<asp:ListItem Value="10">10</asp:ListItem>
<asp:ListItem Value="11">11</asp:ListItem>
<asp:ListItem Value="12">12</asp:ListItem>
<asp:ListItem Value="13">13</asp:ListItem>
<asp:ListItem Value="14">14</asp:ListItem>
<asp:ListItem Value="15">15</asp:ListItem>
<asp:ListItem Value="16">16</asp:ListItem>
<asp:ListItem Value="17">17</asp:ListItem>
<asp:ListItem Value="18">18</asp:ListItem>
<asp:ListItem Value="19">19</asp:ListItem>
<asp:ListItem Value="20">20</asp:ListItem>
<asp:ListItem Value="21">21</asp:ListItem>
<asp:ListItem Value="22">22</asp:ListItem>
<asp:ListItem Value="23">23</asp:ListItem>
</asp:DropDownList></div>
<div><asp:DropDownList ID="ddlFromMM" runat="server">
<asp:ListItem Value="00">00</asp:ListItem>
<asp:ListItem Value="15">15</asp:ListItem>
<asp:ListItem Value="30">30</asp:ListItem>
<asp:ListItem Value="45">45</asp:ListItem>
</asp:DropDownList></div>
<div><asp:DropDownList ID="ddlTillHH" runat="server">
<asp:ListItem Value="00">00</asp:ListItem>
<asp:ListItem Value="01">01</asp:ListItem>
<asp:ListItem Value="02">02</asp:ListItem>
<asp:ListItem Value="03">03</asp:ListItem>
<asp:ListItem Value="04">04</asp:ListItem>
<asp:ListItem Value="05">05</asp:ListItem>
<asp:ListItem Value="06">06</asp:ListItem>
<asp:ListItem Value="07">07</asp:ListItem>
<asp:ListItem Value="08">08</asp:ListItem>
<asp:ListItem Value="09">09</asp:ListItem>
<asp:ListItem Value="10" Selected="True">10</asp:ListItem>
<asp:ListItem Value="11">11</asp:ListItem>
<asp:ListItem Value="12">12</asp:ListItem>
<asp:ListItem Value="13">13</asp:ListItem>
<asp:ListItem Value="14">14</asp:ListItem>
<asp:ListItem Value="15">15</asp:ListItem>
<asp:ListItem Value="16">16</asp:ListItem>
<asp:ListItem Value="17">17</asp:ListItem>
<asp:ListItem Value="18">18</asp:ListItem>
<asp:ListItem Value="19">19</asp:ListItem>
<asp:ListItem Value="20">20</asp:ListItem>
<asp:ListItem Value="21">21</asp:ListItem>
<asp:ListItem Value="22">22</asp:ListItem>
<asp:ListItem Value="23">23</asp:ListItem>
</asp:DropDownList></div>
<div><asp:DropDownList ID="ddlTillMM" runat="server">
<asp:ListItem Value="00">00</asp:ListItem>
<asp:ListItem Value="15">15</asp:ListItem>
<asp:ListItem Value="30">30</asp:ListItem>
<asp:ListItem Value="45">45</asp:ListItem>
</asp:DropDownList></div>
<div><ic:iDropDownList ID="ddlLLessonType" runat="server" LookupCat="LESSONTYPE" /></div>
<div><ic:iDropDownList ID="ddlLRoomType" runat="server" LookupCat="FACTYPE" /></div>
<div><asp:TextBox ID="txtLCapacity" runat="server" /></div>
<div><asp:TextBox ID="txtEqRequest" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><ic:iDropDownList ID="ddlRole" runat="server" LookupCat="MODROLE" /></div>
<div><ict:iContactPickerACTB ID="RoleID" runat="server" /></div>
<div><asp:Button ID="btnAddPerson" runat="server" Text="Add person" /></div>
<div><asp:Label ID="lblPersons" runat="server" /></div>
<div><asp:LinkButton ID="btnClearPersons" runat="server" Text="Clear persons" /></div>
<div><ic:SingleClickButton ID="btnSubmit" runat="server" Text="Submit" /></div>
<div><ic:SingleClickConfirmationButton ID="btnClose" runat="server" Text="Close" ConfirmationMessage="Close without saving?" /></div>

</form>
</body>
</html>
