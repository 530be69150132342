<%@ Page Language="C#" AutoEventWireup="false" Inherits="FacAssetMgmt2.BookingRequestForm" %>
<!DOCTYPE html>
<html>
<head>
<title>BookingRequestForm</title>
<link href="/css/BizCube.css" type="text/css" rel="stylesheet" />
<link href="/css/FA/FAMgmt.css" type="text/css" rel="stylesheet" />
<script type="text/javascript">
function FocusControl(id) { var c = document.getElementById(id); if (c) { c.focus(); } }

var NotClosing = 0;
function ResetFacilityID() { var f = document.getElementById('txtFacID'); if (f) { f.value = ''; } }
function PurposeTBShowHide() {
  var d = document.getElementById('ddlPurpose'), t = document.getElementById('txtPurpose');
  if (d && t) { t.style.display = (d.value == '' || d.value == '_') ? '' : 'none'; }
}
function ShowLocation() {
  function v(id) { var e = document.getElementById(id); return e ? e.value : ''; }
  function mm(x) { return x.length < 2 ? '0' + x : x; }
  var d = v('txtDate'), dt = v('txtDateTo') || d, bt = '';
  var r = document.querySelectorAll('input[name=rblBKType]:checked'); if (r.length) { bt = r[0].value; }
  var url = 'LocationCheck.aspx?RT=' + encodeURIComponent(v('ddlRoomType')) + '&C=' + encodeURIComponent(v('ddlArea')) +
    '&SC=' + encodeURIComponent(v('txtCapacity')) + '&BKType=' + encodeURIComponent(bt) +
    '&From=' + encodeURIComponent(d + ' ' + v('ddlFromHH') + ':' + mm(v('ddlFromMM'))) +
    '&Till=' + encodeURIComponent(dt + ' ' + v('ddlTillHH') + ':' + mm(v('ddlTillMM'))) + '&BKID=' + encodeURIComponent(v('hBookingID'));
  // A weekly repeat is checked week by week on its day (1 = Sunday): the first ticked day, else the start date's.
  var rp = document.querySelectorAll('input[name=rblRepeatType]:checked');
  if (rp.length && rp[0].value.charAt(0) == 'w') {
    var days = document.querySelectorAll('input[id^=cblDays_]:checked'), p = d.split(/\D+/);
    url += '&WD=0&Day=' + (days.length ? days[0].value % 7 + 1 : new Date(p[2], p[1] - 1, p[0]).getDay() + 1);
  }
  window.open(url, 'LocationCheck', 'width=700,height=500,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body>
<form id="form1" runat="server">
<div><asp:Label ID="lblMsg" runat="server" /></div>
<div><asp:Label ID="lblError" runat="server" /></div>
<div><asp:ValidationSummary ID="vsError" runat="server" EnableClientScript="false" /></div>
<div><ic:iRadioButtonList ID="rblBKType" runat="server" AutoPostBack="true" LookupCat="FBTYPE" RepeatDirection="Horizontal" /></div>
<div><table><tr id="trBKTitle" runat="server" ><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server" /></td></tr></table></div>
<div><table><tr id="trBKPurpose" runat="server" ><td>Purpose</td><td><ic:iDropDownList ID="ddlPurpose" runat="server" LookupCat="BKPurpose" /> <asp:TextBox ID="txtPurpose" runat="server" /></td></tr></table></div>
<div><asp:Label ID="lblDateFrom" runat="server" /></div>
<div>Date <date:DateTextBox ID="txtDate" runat="server" /></div>
<div><asp:Label ID="lblDateTo" runat="server" /></div>
<div><date:DateTextBox ID="txtDateTo" runat="server" /></div>
<div><table><tr id="trBRepeat" runat="server" ><td>Repeat</td><td><asp:RadioButtonList ID="rblRepeatType" runat="server" RepeatDirection="Horizontal">
<asp:ListItem Value="" Selected="True">None</asp:ListItem>
<asp:ListItem Value="d1">Daily</asp:ListItem>
<asp:ListItem Value="w1">Weekly</asp:ListItem>
<asp:ListItem Value="w2">Every 2 weeks</asp:ListItem>
<asp:ListItem Value="m1">Monthly</asp:ListItem>
</asp:RadioButtonList></td></tr></table></div>
<div><table><tr id="trBDay" runat="server" ><td>Days</td><td><ic:iCheckBoxList ID="cblDays" runat="server" RepeatDirection="Horizontal">
<asp:ListItem Value="1">Mon</asp:ListItem>
<asp:ListItem Value="2">Tue</asp:ListItem>
<asp:ListItem Value="3">Wed</asp:ListItem>
<asp:ListItem Value="4">Thu</asp:ListItem>
<asp:ListItem Value="5">Fri</asp:ListItem>
<asp:ListItem Value="6">Sat</asp:ListItem>
<asp:ListItem Value="7">Sun</asp:ListItem>
</ic:iCheckBoxList></td></tr></table></div>
<div>From <asp:DropDownList ID="ddlFromHH" runat="server">
<asp:ListItem Value="0">00</asp:ListItem>
<asp:ListItem Value="1">01</asp:ListItem>
<asp:ListItem Value="2">02</asp:ListItem>
<asp:ListItem Value="3">03</asp:ListItem>
<asp:ListItem Value="4">04</asp:ListItem>
<asp:ListItem Value="5">05</asp:ListItem>
<asp:ListItem Value="6">06</asp:ListItem>
<asp:ListItem Value="7">07</asp:ListItem>
<asp:ListItem Value="8">08</asp:ListItem>
<asp:ListItem Value="9" Selected="True">09</asp:ListItem>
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
<asp:ListItem Value="0">00</asp:ListItem>
<asp:ListItem Value="15">15</asp:ListItem>
<asp:ListItem Value="30">30</asp:ListItem>
<asp:ListItem Value="45">45</asp:ListItem>
</asp:DropDownList></div>
<div>Till <asp:DropDownList ID="ddlTillHH" runat="server">
<asp:ListItem Value="0">00</asp:ListItem>
<asp:ListItem Value="1">01</asp:ListItem>
<asp:ListItem Value="2">02</asp:ListItem>
<asp:ListItem Value="3">03</asp:ListItem>
<asp:ListItem Value="4">04</asp:ListItem>
<asp:ListItem Value="5">05</asp:ListItem>
<asp:ListItem Value="6">06</asp:ListItem>
<asp:ListItem Value="7">07</asp:ListItem>
<asp:ListItem Value="8">08</asp:ListItem>
<asp:ListItem Value="9">09</asp:ListItem>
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
<asp:ListItem Value="0">00</asp:ListItem>
<asp:ListItem Value="15">15</asp:ListItem>
<asp:ListItem Value="30">30</asp:ListItem>
<asp:ListItem Value="45">45</asp:ListItem>
</asp:DropDownList></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="ddlFromHH" ErrorMessage="The field 'From' is required" EnableClientScript="false" /></div>
<div>Area <ic:iDropDownList ID="ddlArea" runat="server" AutoPostBack="true" LookupCat="AREA" /></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="ddlArea" ErrorMessage="The field 'Area' is required" EnableClientScript="false" /></div>
<div>Facility type <ic:iDropDownList ID="ddlRoomType" runat="server" /></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlRoomType" ErrorMessage="The field 'Facility type' is required" EnableClientScript="false" /></div>
<div>Capacity <asp:TextBox ID="txtCapacity" runat="server" /></div>
<div><table><tr id="trSUTD" runat="server" ><td>Setup / teardown</td><td><asp:DropDownList ID="ddlSetupTime" runat="server">
<asp:ListItem Value="0">0 min</asp:ListItem>
<asp:ListItem Value="15">15 min</asp:ListItem>
<asp:ListItem Value="30">30 min</asp:ListItem>
<asp:ListItem Value="45">45 min</asp:ListItem>
<asp:ListItem Value="60">60 min</asp:ListItem>
</asp:DropDownList> <asp:DropDownList ID="ddlTeardownTime" runat="server">
<asp:ListItem Value="0">0 min</asp:ListItem>
<asp:ListItem Value="15">15 min</asp:ListItem>
<asp:ListItem Value="30">30 min</asp:ListItem>
<asp:ListItem Value="45">45 min</asp:ListItem>
<asp:ListItem Value="60">60 min</asp:ListItem>
</asp:DropDownList></td></tr></table></div>
<div><asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtDate" ErrorMessage="The field 'Date' is required" EnableClientScript="false" /></div>
<div>Facility <a href="#" onclick="ShowLocation();return false;">Show matching location</a> <asp:TextBox ID="txtFacID" runat="server" AutoPostBack="true" /></div>
<div>Remarks <asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div>Equipment <asp:TextBox ID="txtEqRequest" runat="server" TextMode="MultiLine" Rows="3" /></div>
<div><table><tr id="trNSAction" runat="server" ><td></td><td><ic:SingleClickButton ID="btnNSSubmit" runat="server" Text="Submit" /> <ic:SingleClickConfirmationButton ID="btnNSClose" runat="server" Text="Close" CausesValidation="false" ConfirmationMessage="Close without saving?" /></td></tr></table></div>
<div><table><tr id="trUserTitle" runat="server" ><td colspan="2">Requestor</td></tr></table></div>
<div><table><tr id="trUserDetails" runat="server" ><td>Contact / e-mail</td><td><asp:TextBox ID="txtContact" runat="server" /> <asp:TextBox ID="txtEmail" runat="server" /></td></tr></table></div>
<div><table><tr id="trRequestor" runat="server" ><td>Requestor</td><td><ict:iContactPickerACTB ID="txtRequestor" runat="server" AutoPostBack="true" /></td></tr></table></div>
<div><table><tr id="trTNC" runat="server" ><td></td><td><asp:CheckBox ID="cbxTNC" runat="server" Text="I accept the terms and conditions" /></td></tr></table></div>
<div><table><tr id="trUserOption" runat="server" ><td></td><td><ic:SingleClickButton ID="btnSubmit" runat="server" Text="Submit" /> <ic:SingleClickConfirmationButton ID="btnClose" runat="server" Text="Close" CausesValidation="false" ConfirmationMessage="Close without saving?" /></td></tr></table></div>
<div><table><tr id="trADTitle" runat="server" ><td colspan="2">Administration <asp:Label ID="lblAdTitleNo" runat="server" /></td></tr></table></div>
<div><table><tr id="trADAction" runat="server" ><td>Admin remarks</td><td><asp:TextBox ID="txtAdminRemarks" runat="server" TextMode="MultiLine" Rows="3" /> <ic:SingleClickConfirmationButton ID="btnApprove" runat="server" Text="Approve" ConfirmationMessage="Approve this booking?" /> <ic:SingleClickConfirmationButton ID="btnReject" runat="server" Text="Reject" CausesValidation="false" ConfirmationMessage="Reject this booking?" /> <ic:SingleClickButton ID="btnASubmit" runat="server" Text="Save" /> <ic:SingleClickConfirmationButton ID="btnAClose" runat="server" Text="Close" CausesValidation="false" ConfirmationMessage="Close without saving?" /></td></tr></table></div>
<div><input type="hidden" id="hBookingID" runat="server" /></div>

</form>
</body>
</html>
