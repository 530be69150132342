Imports Microsoft.VisualBasic
Imports System.Globalization
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Confirmation page for four actions chosen by the FUNC query value: checking a user into or out
''' of a facility, and loaning out or taking back an asset. Page_Load sets which due-time controls
''' show on every request. On the first load it also fills the title, an HTML summary label and a
''' default due time, taken from a booking row, a use row or a configured default duration. The
''' custom validator requires a future due time for the two starting actions. btnUpdate_Click then
''' calls the matching sqlFAMgmtFunctions routine with the current time and the comments, and either
''' shows the returned message or stores a message in Session("Msg") and redirects to
''' FATracking.aspx with a user ID.
''' </summary>
Public Class FAConfirmation
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object
#End Region

#Region "General"
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on postbacks too, so the visibility switch is reapplied before click and validation
    ''' events. Hiding cValidator for ChkOut and Return switches off the due-time check for those
    ''' actions. Any FUNC other than the four known values redirects to FATracking.aspx and ends the
    ''' response.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objDate As New System.Globalization.DateTimeFormatInfo()

        ' Set date format
        objDate.DateSeparator = " " ' May need updating to accomodate other culture settings
        ' With a space separator, day 5 of month 3 is shown as "5 03" followed by the four-digit
        ' year.
        objDate.ShortDatePattern = "d MM yyyy" ' May need updating to accomodate other culture settings
        dtDate.xDateTimeFormatInfo = objDate

        'Handle special view. NTS: Only checks if func is valid.
        Dim NewDue As Long, sFuncCode As String = Request.QueryString("FUNC")
        Select Case sFuncCode
            Case "ChkIn"
                lblDate.Visible = True
                dtDate.Visible = True
                dtTime.Visible = True
            Case "ChkOut"
                lblDate.Visible = False
                dtDate.Visible = False
                dtTime.Visible = False
                cValidator.Visible = False
            Case "Loan"
                lblDate.Visible = True
                dtDate.Visible = True
                dtTime.Visible = True
            Case "Return"
                lblDate.Visible = False
                dtDate.Visible = False
                dtTime.Visible = False
                cValidator.Visible = False
            Case Else 'Not valid
                Response.Redirect("FATracking.aspx", True)
        End Select

        ' Fields are filled only on the first load, so a due time or comment the user edits
        ' survives the postback caused by the update button.
        If Page.IsPostBack = False Then
            sFuncCode = Request.QueryString("FUNC")
            Select Case sFuncCode
                Case "ChkIn"
                    ' A non-empty FBID means checking in against an existing facility booking. The
                    ' raw value is HTML-encoded for the title, while LoadFacBookDueDate gets it
                    ' through CInt, which throws on non-numeric text.
                    If Len(Request.QueryString("FBID")) > 0 Then 'Based on booking
                        lblTitle.Text = "Confirm check-in (BookingID:" & Server.HtmlEncode(Request.QueryString("FBID")) & ")"

                        LoadFacBookDueDate(CInt(Request.QueryString("FBID")))
                    Else
                        lblTitle.Text = "Confirm check-in (No booking)"

                        ' Without a booking, the summary is built from the UID and FacID query
                        ' values.
                        lblData.Text = "User: <b>" & IGWebAppSecure.Main.GetDisplayName(CInt(Request.QueryString("UID"))) & _
                                        "</b><BR>Facility: <b>" & sqlFAMgmtFunctions.GetFacilityName(CInt(Request.QueryString("FacID"))) & "</b>"

                        ' The duration setting is parsed as a date and measured in seconds from
                        ' midnight on 1 Jan 1900. For example, "2 Jan 1900 02:00" gives 86400 +
                        ' 7200 = 93600 seconds, so the default due time is 26 hours from now. With
                        ' no setting, the default is now, which the validator rejects until the
                        ' user picks a later time.
                        If Len(ConfigurationManager.AppSettings("FA_DefFacilityLoanDuration")) > 0 Then
                            NewDue = DateDiff(DateInterval.Second, CDate("1 Jan 1900 00:00"), CDate(ConfigurationManager.AppSettings("FA_DefFacilityLoanDuration")))

                            dtTime.xDateTime = DateAdd(DateInterval.Second, NewDue, Now)
                        Else
                            dtTime.xDateTime = Now
                        End If
                    End If

                    ' This label text is also quoted in the validator's error messages.
                    lblDate.Text = "Check-out date&nbsp&nbsp"
                Case "ChkOut"
                    lblTitle.Text = "Confirm check-out"
                    ' Check-out reads the open use record named by FUID; the due-time controls are
                    ' hidden for this action.
                    LoadFacUseData(CInt(Request.QueryString("FUID")))
                Case "Loan"
                    ' Mirrors the check-in branch, using ABID, AstID and the asset loan duration
                    ' setting instead.
                    If Len(Request.QueryString("ABID")) > 0 Then 'Based on booking
                        lblTitle.Text = "Confirm loan (BookingID:" & Server.HtmlEncode(Request.QueryString("ABID")) & ")"

                        LoadAstBookDueDate(CInt(Request.QueryString("ABID")))
                    Else
                        lblTitle.Text = "Confirm loan (No booking)"

                        lblData.Text = "User: <b>" & IGWebAppSecure.Main.GetDisplayName(CInt(Request.QueryString("UID"))) & _
                                        "</b><BR>Asset: <b>" & sqlFAMgmtFunctions.GetAssetName(CInt(Request.QueryString("AstID"))) & "</b>"

                        If Len(ConfigurationManager.AppSettings("FA_DefAssetLoanDuration")) > 0 Then
                            NewDue = DateDiff(DateInterval.Second, CDate("1 Jan 1900 00:00"), CDate(ConfigurationManager.AppSettings("FA_DefAssetLoanDuration")))

                            dtTime.xDateTime = DateAdd(DateInterval.Second, NewDue, Now)
                        Else
                            dtTime.xDateTime = Now
                        End If
                    End If

                    lblDate.Text = "Return date&nbsp&nbsp"
                Case "Return"
                    lblTitle.Text = "Confirm return"
                    LoadAstUseData(CInt(Request.QueryString("AUID")))
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Reads one facility booking row and sets the default due time to its DateTo. The user shown
    ''' comes from the UID query value, not from the booking. If no row matches, the summary and due
    ''' time are left as they were.
    ''' </summary>
    Private Sub LoadFacBookDueDate(ByVal BookingID As Integer)
        Dim objConnection As SqlConnection = New SqlConnection(ConnStr)
        Dim objCommand As New SqlCommand("SELECT FacilityID, DateFrom, DateTo FROM tblFAFacilityBooking WHERE FacilityBookingID=" & BookingID, objConnection)
        objConnection.Open()
        ' SingleRow means only the first matching row is read.
        Dim objReader As SqlDataReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
        If objReader.Read Then
            dtTime.xDateTime = CDate(objReader("DateTo"))
            lblData.Text = "User: <b>" & IGWebAppSecure.Main.GetDisplayName(CInt(Request.QueryString("UID"))) & _
                            "</b><BR>Facility: <b>" & sqlFAMgmtFunctions.GetFacilityName(CInt(objReader("FacilityID"))) & _
                            "</b><BR>From: <b>" & Format(objReader("DateFrom"), "d MMM yyyy, HH:mm") & _
                            "</b><BR>To: <b>" & Format(objReader("DateTo"), "d MMM yyyy, HH:mm") & "</b>"
        End If
        objReader.Close()
        objConnection.Close()
        objReader = Nothing
        objCommand = Nothing
        objConnection = Nothing
    End Sub

    ''' <summary>
    ''' Asset counterpart of LoadFacBookDueDate, reading tblFAAssetBooking by AssetBookingID.
    ''' </summary>
    Private Sub LoadAstBookDueDate(ByVal BookingID As Integer)
        Dim objConnection As SqlConnection = New SqlConnection(ConnStr)
        Dim objCommand As New SqlCommand("SELECT AssetID, DateFrom, DateTo FROM tblFAAssetBooking WHERE AssetBookingID=" & BookingID, objConnection)
        objConnection.Open()
        Dim objReader As SqlDataReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
        If objReader.Read Then
            dtTime.xDateTime = CDate(objReader("DateTo"))
            lblData.Text = "User: <b>" & IGWebAppSecure.Main.GetDisplayName(CInt(Request.QueryString("UID"))) & _
                            "</b><BR>Asset: <b>" & sqlFAMgmtFunctions.GetAssetName(CInt(objReader("AssetID"))) & _
                            "</b><BR>From: <b>" & Format(objReader("DateFrom"), "d MMM yyyy, HH:mm") & _
                            "</b><BR>To: <b>" & Format(objReader("DateTo"), "d MMM yyyy, HH:mm") & "</b>"
        End If
        objReader.Close()
        objConnection.Close()
        objReader = Nothing
        objCommand = Nothing
        objConnection = Nothing
    End Sub

    ''' <summary>
    ''' Loads a facility use record for check-out. The stored comments go into the comments box, and
    ''' the user comes from the record itself. A due line and late warning are added only when
    ''' FacilityDue is not null.
    ''' </summary>
    Private Sub LoadFacUseData(ByVal FacUseID As Integer)
        Dim objConnection As SqlConnection = New SqlConnection(ConnStr)
        Dim objCommand As New SqlCommand("SELECT UserID, FacilityID, Comments, FacilityDue FROM tblFAFacilityUse WHERE FacilityUseID=" & FacUseID, objConnection)
        objConnection.Open()
        Dim objReader As SqlDataReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
        If objReader.Read Then
            txtComments.Text = NZStr(objReader("Comments"), "")
            lblData.Text = "User: <b>" & IGWebAppSecure.Main.GetDisplayName(CInt(objReader("UserID"))) & _
                            "</b><BR>Facility: <b>" & sqlFAMgmtFunctions.GetFacilityName(CInt(objReader("FacilityID"))) & "</b>"
            If IsDBNull(objReader("FacilityDue")) = False Then
                lblData.Text = lblData.Text & "<BR>Due: <b>" & Format(objReader("FacilityDue"), "d MMM yyyy, HH:mm") & "</b>"

                ' A positive count means now is later than the due time. For example, due at
                ' 10:00:00 and now at 10:00:05 gives 5 and the warning; exactly at the due second
                ' gives 0 and no warning.
                If DateDiff(DateInterval.Second, CDate(objReader("FacilityDue")), Now) > 0 Then
                    lblMsg.Text = "Warning: Late facility check-out!"
                End If
            End If
        End If
        objReader.Close()
        objConnection.Close()
        objReader = Nothing
        objCommand = Nothing
        objConnection = Nothing
    End Sub

    ''' <summary>
    ''' Asset counterpart of LoadFacUseData, warning when the loan is past AssetDue.
    ''' </summary>
    Private Sub LoadAstUseData(ByVal AstUseID As Integer)
        Dim objConnection As SqlConnection = New SqlConnection(ConnStr)
        Dim objCommand As New SqlCommand("SELECT UserID, AssetID, Comments, AssetDue FROM tblFAAssetUse WHERE AssetUseID=" & AstUseID, objConnection)
        objConnection.Open()
        Dim objReader As SqlDataReader = objCommand.ExecuteReader(CommandBehavior.SingleRow)
        If objReader.Read Then
            txtComments.Text = NZStr(objReader("Comments"), "")
            lblData.Text = "User: <b>" & IGWebAppSecure.Main.GetDisplayName(CInt(objReader("UserID"))) & _
                            "</b><BR>Asset: <b>" & sqlFAMgmtFunctions.GetAssetName(CInt(objReader("AssetID"))) & "</b>"
            If IsDBNull(objReader("AssetDue")) = False Then
                lblData.Text = lblData.Text & "<BR>Due: <b>" & Format(objReader("AssetDue"), "d MMM yyyy, HH:mm") & "</b>"

                If DateDiff(DateInterval.Second, CDate(objReader("AssetDue")), Now) > 0 Then
                    lblMsg.Text = "Warning: Late return!"
                End If
            End If
        End If
        objReader.Close()
        objConnection.Close()
        objReader = Nothing
        objCommand = Nothing
        objConnection = Nothing
    End Sub

    ''' <summary>
    ''' An empty field, or a value equal to the Date literal #12:00:00 AM# (midnight of 1 Jan year
    ''' 1), is reported as missing. Any value not later than now is rejected as not in the future.
    ''' Otherwise args.IsValid keeps its default of True.
    ''' </summary>
    Private Sub cValidator_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cValidator.ServerValidate
        If Len(dtTime.Text) > 0 Then
            If dtTime.xDateTime = #12:00:00 AM# Then
                args.IsValid = False
                cValidator.ErrorMessage = "The field '" & lblDate.Text & "' is required"
            ElseIf dtTime.xDateTime <= Now Then
                cValidator.ErrorMessage = "The field '" & lblDate.Text & "' has to be a future date"
                args.IsValid = False
            End If
        Else
            args.IsValid = False
            cValidator.ErrorMessage = "The field '" & lblDate.Text & "' is required"
        End If
    End Sub

    ''' <summary>
    ''' Acts only when all visible validators passed. For the starting actions, a result greater
    ''' than zero counts as success, which stores a message and redirects. Anything else shows sMsg
    ''' on the page.
    ''' </summary>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim BookingID, UID As Integer, sMsg As String = String.Empty

        If Page.IsValid Then
            Select Case Request.QueryString("FUNC")
                Case "ChkIn"
                    UID = CInt(Request.QueryString("UID"))

                    ' IIf evaluates both branches before choosing, and CInt then converts the
                    ' chosen FBID or 0. An absent FBID therefore selects the no-booking path.
                    BookingID = CInt(IIf(Len(Request.QueryString("FBID")) > 0, Request.QueryString("FBID"), 0))

                    If BookingID > 0 Then 'Based on booking
                        ' The booking-based overload receives no due time, so dtTime appears here
                        ' only in the success message.
                        If sqlFAMgmtFunctions.UseFacility(BookingID, Now, txtComments.Text, sMsg) > 0 Then
                            Session("Msg") = "Sucessfully checked-in to facility, due for check-out on " & Format(dtTime.xDateTime, "d MMM yyyy, HH:mm")

                            ' Passing True ends the response, so no code after the redirect runs.
                            Response.Redirect("FATracking.aspx?UID=" & UID, True)
                        Else
                            lblMsg.Text = sMsg
                        End If
                    Else '***NEW BOOKING***
                        ' The no-booking overload receives the user, facility, start time (now)
                        ' and the chosen due time, so the validated dtTime becomes the due time.
                        If sqlFAMgmtFunctions.UseFacility(UID, CInt(Request.QueryString("FacID")), Now, dtTime.xDateTime, txtComments.Text, sMsg) > 0 Then
                            Session("Msg") = "Sucessfully checked-in to facility, due for check-out on " & Format(dtTime.xDateTime, "d MMM yyyy, HH:mm")

                            Response.Redirect("FATracking.aspx?UID=" & UID, True)
                        Else
                            lblMsg.Text = sMsg
                        End If
                    End If
                Case "ChkOut"
                    ' The returned value is used as the user ID in the redirect. Check-out always
                    ' redirects whatever the outcome, passing along any message through
                    ' Session("Msg").
                    UID = sqlFAMgmtFunctions.EndUseFacility(CInt(Request.QueryString("FUID")), Now, txtComments.Text, sMsg)

                    If Len(sMsg) > 0 Then
                        Session("Msg") = sMsg
                    End If

                    Response.Redirect("FATracking.aspx?UID=" & UID, True)
                Case "Loan"
                    UID = CInt(Request.QueryString("UID"))

                    BookingID = CInt(IIf(Len(Request.QueryString("ABID")) > 0, Request.QueryString("ABID"), 0))

                    If BookingID > 0 Then 'Based on booking
                        If sqlFAMgmtFunctions.UseAsset(BookingID, Now, txtComments.Text, sMsg) > 0 Then
                            Session("Msg") = "Sucessfully loaned out asset, due return on " & Format(dtTime.xDateTime, "d MMM yyyy, HH:mm")

                            Response.Redirect("FATracking.aspx?UID=" & UID, True)
                        Else
                            lblMsg.Text = sMsg
                        End If
                    Else '***NEW BOOKING***
                        ' Asset counterpart of the new-booking call, using the AstID query value.
                        If sqlFAMgmtFunctions.UseAsset(UID, CInt(Request.QueryString("AstID")), Now, dtTime.xDateTime, txtComments.Text, sMsg) > 0 Then
                            Session("Msg") = "Sucessfully loaned out asset, due return on " & Format(dtTime.xDateTime, "d MMM yyyy, HH:mm")

                            Response.Redirect("FATracking.aspx?UID=" & UID, True)
                        Else
                            lblMsg.Text = sMsg
                        End If
                    End If
                Case "Return"
                    ' Same pattern as check-out: the return value sets the redirect's user ID, and
                    ' a non-empty message goes to the session.
                    UID = sqlFAMgmtFunctions.EndUseAsset(CInt(Request.QueryString("AUID")), Now, txtComments.Text, sMsg)

                    If Len(sMsg) > 0 Then
                        Session("Msg") = sMsg
                    End If

                    Response.Redirect("FATracking.aspx?UID=" & UID, True)
                ' Page_Load has already redirected any other FUNC before click events run, so this
                ' branch repeats that check.
                Case Else 'Not valid
                    Response.Redirect("FATracking.aspx", True)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Returns to the tracking page for the UID in the query string without calling any update
    ''' routine.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Response.Redirect("FATracking.aspx?UID=" & Request.QueryString("UID"), True)
    End Sub
#End Region

End Class
