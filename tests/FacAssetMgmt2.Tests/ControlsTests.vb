' Tests (namespace FacAssetMgmt2.Tests, the project's root namespace) of the rules the pages rest on in the stand-ins for the outside web controls.
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports iControls
Imports PeterBlum.PetersDatePackage
Imports Telerik.Web.UI

Public Class ControlsTests

    ' A date typed in the page's format comes back as that date; a malformed one is not a date.
    ' DateTextBox uses the pages' "d MM yyyy" format info; RadDatePicker reads its posted text in DateFormat.
    <Theory>
    <InlineData("DateTextBox", "5 03 2024", "2024-03-05")>
    <InlineData("DateTextBox", "31 02 2024", Nothing)>
    <InlineData("DateTextBox", "5/3/24x", Nothing)>
    <InlineData("RadDatePicker", "5 Mar 2024", "2024-03-05")>
    <InlineData("RadDatePicker", "5 Mxr 2024", Nothing)>
    Public Sub TypedDate_IsReadBackOnlyWhenWellFormed(control As String, typed As String, expected As String)
        Dim got As Date?
        If control = "DateTextBox" Then
            Dim dtfi As New DateTimeFormatInfo() With {.DateSeparator = " ", .ShortDatePattern = "d MM yyyy"}
            Dim box As New DateTextBox() With {.xDateTimeFormatInfo = dtfi, .Text = typed}
            got = If(box.xIsValidDateB, box.xDate, CType(Nothing, Date?))
            If expected Is Nothing Then Assert.Equal(Date.MinValue, box.xDate)
        Else
            Dim picker As New RadDatePicker() With {.ID = "dp", .SelectedDate = #1/1/2000#}
            Dim changed As Boolean = picker.LoadPostData("dp", New NameValueCollection From {{"dp", typed}})
            Assert.True(changed)
            got = picker.SelectedDate
        End If
        Assert.Equal(If(expected Is Nothing, CType(Nothing, Date?), Date.Parse(expected, CultureInfo.InvariantCulture)), got)
    End Sub

    ' Populate lists the blank item first, then one item per row: value LookupKey, text Description,
    ' whether from SQLString (text column first here) or from the lookup category.
    <Theory>
    <InlineData("", "FBStatus")>
    <InlineData("SELECT Description, LookupKey FROM tblFALookup WHERE LookupCat = 'FBStatus' ORDER BY DefaultID, Description", "")>
    Public Sub Populate_FillsFromDatabaseAfterBlankItem(sql As String, lookupCat As String)
        Dim expected = Query("SELECT LookupKey, Description FROM tblFALookup WHERE LookupCat = 'FBStatus' ORDER BY DefaultID, Description")
        Dim ddl As New iDropDownList() With {.ConnectionString = ConnStr, .SQLString = sql, .LookupCat = lookupCat}
        ddl.Populate(True, "Any", "")

        Assert.True(expected.Rows.Count > 0)
        Assert.Equal({"Any|"}.Concat(expected.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Description")) & "|" & CStr(r("LookupKey")))),
                     ddl.Items.Cast(Of ListItem)().Select(Function(li) li.Text & "|" & li.Value))
    End Sub

    ' The scheduler raises the event of the action posted back, with that appointment's ID; a delete
    ' of an appointment the page marked not editable raises nothing.
    <Theory>
    <InlineData("click:S12", "Click S12")>
    <InlineData("delete:S12", "Delete S12")>
    <InlineData("delete:13", "")>
    <InlineData("update:S12|2024-03-05 10:00|2024-03-05 11:30", "Update S12 10:00-11:30")>
    <InlineData("insert:638452260000000000|638452296000000000|Meeting|7", "Insert Meeting 7")>
    Public Sub Scheduler_RaisesPostedActionWithAppointmentID(argument As String, expected As String)
        Dim data As New DataTable()
        data.Columns.Add("ID") : data.Columns.Add("Title") : data.Columns.Add("DateFrom", GetType(Date))
        data.Columns.Add("DateTo", GetType(Date)) : data.Columns.Add("FacilityID", GetType(Integer))
        data.Rows.Add("S12", "Lecture", #3/5/2024 9:00:00 AM#, #3/5/2024 10:00:00 AM#, 7)
        data.Rows.Add("13", "Exam", #3/5/2024 1:00:00 PM#, #3/5/2024 2:00:00 PM#, 7)
        Dim rs As New RadScheduler() With {.ID = "rs", .DataKeyField = "ID", .DataSubjectField = "Title", .DataStartField = "DateFrom",
                                           .DataEndField = "DateTo", .SelectedDate = #3/5/2024#, .DataSource = data}
        rs.ResourceTypes.Add(New ResourceType With {.Name = "Facility", .ForeignKeyField = "FacilityID", .KeyField = "FacilityID"})
        Dim got As String = ""
        AddHandler rs.AppointmentDataBound, Sub(s, e) e.Appointment.AllowEdit = (CStr(e.Appointment.ID) <> "13")
        AddHandler rs.AppointmentClick, Sub(s, e) got = "Click " & CStr(e.Appointment.ID)
        AddHandler rs.AppointmentDelete, Sub(s, e) got = "Delete " & CStr(e.Appointment.ID)
        AddHandler rs.AppointmentUpdate, Sub(s, e) got = "Update " & CStr(e.Appointment.ID) & " " &
                                                     e.ModifiedAppointment.Start.ToString("HH:mm") & "-" & e.ModifiedAppointment.End.ToString("HH:mm")
        AddHandler rs.AppointmentInsert, Sub(s, e) got = "Insert " & e.Appointment.Subject & " " &
                                                     CStr(e.Appointment.Resources.GetResourceByType("Facility").Key)
        rs.DataBind()
        Assert.Equal(2, rs.Appointments.Count)

        rs.RaisePostBackEvent(argument)
        Assert.Equal(expected, got)
    End Sub

End Class
