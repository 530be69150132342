' Shows one facility use record in a popup window, with its linked booking details if there is
' one. Page_Load sets the connection string and, on the first request only, reads the FUID query
' string value and passes it to GenData. GenData runs a single joined query and fills the labels
' from the first row. It also chooses between the bookings panel and the no-records label. Both a
' missing FUID and the Cancel button close the window by registering a client-side self.close
' script.
Option Explicit On

Imports FacAssetMgmt2.modData
Imports FacAssetMgmt2.sqlFAMgmtFunctions

Imports System.Data.SqlClient

Imports IGWebAppSecure

Public Class AdminFacUseDetails
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection

    End Sub
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents lblAdminComments As System.Web.UI.WebControls.Label
    Protected WithEvents lblProcOn As System.Web.UI.WebControls.Label
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents lblReqComments As System.Web.UI.WebControls.Label
    Protected WithEvents lblReqOn As System.Web.UI.WebControls.Label
    Protected WithEvents lblTo As System.Web.UI.WebControls.Label
    Protected WithEvents lblFrom As System.Web.UI.WebControls.Label
    Protected WithEvents pnlBookings As System.Web.UI.WebControls.Panel
    Protected WithEvents lblNoRecords As System.Web.UI.WebControls.Label
    Protected WithEvents lblDateDue As System.Web.UI.WebControls.Label
    Protected WithEvents lblUser As System.Web.UI.WebControls.Label
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblChkInDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblChkOutDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblUseComments As System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        IGWebAppSecure.Main.PopUpWindowInit(Me)
        ' The connection string is set on every request, before GenData opens the connection.
        SqlConnection1.ConnectionString = ConnStr

        ' Data is loaded only on the first request, so a postback such as Cancel does not query
        ' the database again.
        If (Not Page.IsPostBack) Then
            ' Any FUID that NZInt does not turn into a positive number closes the popup instead of
            ' running the query.
            If NZInt(Request.QueryString("FUID"), 0) > 0 Then
                GenData(NZInt(Request.QueryString("FUID"), 0))
            Else
                '*** No record ID specified shut down this window
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills every detail label for the given FacilityUseID from one query. It opens SqlConnection1
    ''' itself and closes it before returning.
    ''' </summary>
    Private Sub GenData(ByVal UseID As Integer)
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader
        Dim Query As String
        Dim FacBookID As Integer
        Dim backStr As String

        '*** Get FacilityUse info
        Query = "SELECT tblFAFacilityUse.FacilityID, tblFAFacilities.Facility, tblSecLogins.DispName AS UserDispName, " & _
                "tblFAFacilityUse.CheckIn, tblSecLogins_1.DispName AS ProcChkInBy, " & _
                "tblFAFacilityUse.CheckOut, tblSecLogins_2.DispName AS ProcChkOutBy, " & _
                "tblFAFacilityUse.FacilityDue, tblFAFacilityUse.Comments AS UseComments, " & _
                "tblFAFacilityBooking.FacilityBookingID, tblFAFacilityBooking.DateFrom, " & _
                "tblFAFacilityBooking.DateTo, tblFAFacilityBooking.RequestDate, " & _
                "tblFAFacilityBooking.RequestComments, tblFAFacilityBooking.ProcessedDate, " & _
                "tblSecLogins_3.DispName AS BookingProcBy, " & _
                "tblFAFacilityBooking.Comments AS AdminRequestComments " & _
                "FROM tblSecLogins RIGHT OUTER JOIN " & _
                "tblFAFacilityUse LEFT OUTER JOIN " & _
                "tblSecLogins tblSecLogins_1 ON " & _
                "tblFAFacilityUse.ProcessedChkInBy = tblSecLogins_1.LoginID LEFT OUTER JOIN " & _
                "tblSecLogins tblSecLogins_2 ON " & _
                "tblFAFacilityUse.ProcessedChkOutBy = tblSecLogins_2.LoginID ON " & _
                "tblSecLogins.LoginID = tblFAFacilityUse.UserID LEFT OUTER JOIN " & _
                "tblFAFacilityBooking LEFT OUTER JOIN " & _
                "tblSecLogins tblSecLogins_3 ON " & _
                "tblFAFacilityBooking.ProcessedBy = tblSecLogins_3.LoginID ON " & _
                "tblFAFacilityUse.FacilityBookingID = tblFAFacilityBooking.FacilityBookingID " & _
                "LEFT OUTER JOIN tblFAFacilities ON " & _
                "tblFAFacilityUse.FacilityID = tblFAFacilities.FacilityID " & _
                "WHERE (tblFAFacilityUse.FacilityUseID=" & UseID & ")"

        ' tblSecLogins is joined under four aliases to turn the user, check-in processor,
        ' check-out processor and booking processor IDs into display names. The outer joins still
        ' return the use row when any of these, the booking or the facility is absent. UseID is an
        ' Integer, so the concatenated WHERE clause holds only a number.
        cmd = New SqlCommand(Query, SqlConnection1)
        SqlConnection1.Open()
        reader = cmd.ExecuteReader

        ' Only the first row is read; if no row matches, the labels keep their markup defaults.
        If reader.Read Then
            ' The facility name and the title suffix are HTML-encoded together before display.
            lblTitle.Text = Server.HtmlEncode(reader("Facility") & " Use Details")
            lblUser.Text = Server.HtmlEncode(NZStr(reader("UserDispName"), ""))
            backStr = GetDateStr(CDate(reader("CheckIn")))
            ' The "(Processed by: ...)" suffix is added only when GetDateStr returns something
            ' other than "-". For example, a dash gives just "-" and no processor name.
            lblChkInDate.Text = backStr & IIf(StrComp(backStr, "-") = 0, "", " (Processed by:" & Server.HtmlEncode(NZStr(reader("ProcChkInBy"), "")) & ")")
            backStr = GetDateStr(NZDate(reader("CheckOut")))
            lblChkOutDate.Text = backStr & IIf(StrComp(backStr, "-") = 0, "", " (Processed by:" & Server.HtmlEncode(NZStr(reader("ProcChkOutBy"), "")) & ")")
            lblDateDue.Text = GetDateStr(NZDate(reader("FacilityDue")))
            ' The text is encoded first and the newlines are swapped afterwards, so the inserted
            ' <br> tags stay as real line breaks while user text stays encoded.
            lblUseComments.Text = Replace(Server.HtmlEncode(NZStr(reader("UseComments"), "")), vbNewLine, "<br>")

            ' The booking is left-joined, so a use with no booking yields a null
            ' FacilityBookingID, which is handled here as 0.
            FacBookID = NZInt(reader("FacilityBookingID"), 0)
            If FacBookID > 0 Then
                '*** Facility has a booking
                lblNoRecords.Visible = False
                ' The booking labels below are filled only in this branch, because DateFrom,
                ' DateTo and RequestDate go straight through CDate.
                pnlBookings.Visible = True
                lblFrom.Text = GetDateStr(CDate(reader("DateFrom")))
                lblTo.Text = GetDateStr(CDate(reader("DateTo")))
                lblReqOn.Text = GetDateStr(CDate(reader("RequestDate")))
                lblReqComments.Text = Replace(Server.HtmlEncode(NZStr(reader("RequestComments"), "")), vbNewLine, "<br>")
                ' The status text does not come from the query above; it is looked up separately
                ' by booking ID.
                lblStatus.Text = GetFacBookStatus(FacBookID, True)
                backStr = GetDateStr(NZDate(reader("ProcessedDate")))
                ' The processed date follows the same "-" rule as the check-in and check-out
                ' dates.
                lblProcOn.Text = backStr & IIf(StrComp(backStr, "-") = 0, "", " (Processed by:" & Server.HtmlEncode(NZStr(reader("BookingProcBy"), "")) & ")")
                lblAdminComments.Text = Replace(Server.HtmlEncode(NZStr(reader("AdminRequestComments"), "")), vbNewLine, "<br>")
            Else
                '*** Facility does not have a booking
                lblNoRecords.Visible = True
                pnlBookings.Visible = False
            End If

        End If

        ' The connection is closed whether or not a row was found.
        SqlConnection1.Close()

    End Sub

    ''' <summary>
    ''' Closes the popup by emitting the same client script that Page_Load uses for a missing FUID.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        '*** Just shut down this window
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
    End Sub
End Class
