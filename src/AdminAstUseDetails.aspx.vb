' Shows one asset loan record and any booking linked to it in a popup window. Page_Load gives the
' designer-created connection its connection string and reads AUID. A positive id is passed to
' GenData, and anything else closes the window. GenData runs a single joined query and fills the
' labels from the first row, showing the booking panel only when a booking is linked. The Cancel
' button also closes the window.
Imports IGWebAppSecure.Main
Imports System.Data.SqlClient

Public Class AdminAstUseDetails
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' InitializeComponent creates SqlConnection1 here, so it exists before Page_Load sets its
    ''' connection string.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        IGWebAppSecure.Main.PopUpWindowInit(Page)

        ' The connection string is set on every request, including postbacks.
        SqlConnection1.ConnectionString = ConnStr

        If Not Page.IsPostBack Then
            ' Only a positive AUID loads data. Otherwise the popup closes itself on first load.
            If NZInt(Request.QueryString("AUID"), 0) > 0 Then
                GenData(NZInt(Request.QueryString("AUID"), 0))
            Else
                Me.ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
            End If
        End If
    End Sub

    Private Sub GenData(ByVal UseID As Integer)
        ' tblSecLogins is joined four times. The base alias gives the borrower, _1 the person who
        ' processed the loan out, _2 the person who processed it in, and _3 the person who
        ' processed the booking. The outer joins keep the loan row even when the booking, asset or
        ' any login is missing. UseID is an Integer, so only its digits enter the SQL.
        Dim StrSQL As String = "SELECT tblFAAssetUse.AssetID, tblFAAssets.Asset, " & _
            "tblSecLogins.DispName AS UserDispName, tblFAAssetUse.DateOut, " & _
            "tblSecLogins_1.DispName AS ProcOutBy, tblFAAssetUse.DateIn, " & _
            "tblSecLogins_2.DispName AS ProcInBy, tblFAAssetUse.AssetDue, " & _
            "tblFAAssetUse.Comments AS LoanComments, tblFAAssetBooking.AssetBookingID, " & _
            "tblFAAssetBooking.DateFrom, tblFAAssetBooking.DateTo, " & _
            "tblFAAssetBooking.RequestDate, tblFAAssetBooking.RequestComments, " & _
            "tblFAAssetBooking.ProcessedDate, tblSecLogins_3.DispName AS BookingProcBy, " & _
            "tblFAAssetBooking.Comments AS AdminRequestComments " & _
            "FROM tblSecLogins RIGHT OUTER JOIN tblFAAssetUse LEFT OUTER JOIN " & _
            "tblSecLogins tblSecLogins_2 ON tblFAAssetUse.ProcessedInBy = " & _
            "tblSecLogins_2.LoginID LEFT OUTER JOIN tblSecLogins tblSecLogins_1 ON " & _
            "tblFAAssetUse.ProcessedOutBy = tblSecLogins_1.LoginID ON " & _
            "tblSecLogins.LoginID = tblFAAssetUse.UserID LEFT OUTER JOIN " & _
            "tblFAAssetBooking LEFT OUTER JOIN tblSecLogins tblSecLogins_3 ON " & _
            "tblFAAssetBooking.ProcessedBy = tblSecLogins_3.LoginID ON " & _
            "tblFAAssetUse.AssetBookingID = tblFAAssetBooking.AssetBookingID LEFT OUTER JOIN " & _
            "tblFAAssets ON tblFAAssetUse.AssetID = tblFAAssets.AssetID " & _
            "WHERE (tblFAAssetUse.AssetUseID=" & UseID & ")"
        Dim SqlCmd As New SqlCommand(StrSQL, SqlConnection1)  'Declaring SqlCommand Object: SqlCmd
        SqlConnection1.Open()   'Opening Connection
        Dim oLib As SqlDataReader = SqlCmd.ExecuteReader    'Creating DataReader: oLib
        ' If no row matches, the labels keep their markup values.
        If oLib.Read Then
            lblTitle.Text = Server.HtmlEncode(NZStr(oLib("Asset"), "")) & " Use Details"
            lblUser.Text = Server.HtmlEncode(NZStr(oLib("UserDispName"), ""))
            Dim strDate As String = GetDateStr(CDate(oLib("DateOut")))
            ' A date string of "-" gets no "Processed by" suffix, so an empty date shows just "-".
            lblDateOut.Text = strDate & IIf(StrComp(strDate, "-") = 0, "", " (Processed by:" & Server.HtmlEncode(NZStr(oLib("ProcOutBy"), "")) & ")")
            strDate = GetDateStr(NZDate(oLib("DateIn")))
            lblDateIn.Text = strDate & IIf(StrComp(strDate, "-") = 0, "", " (Processed by:" & Server.HtmlEncode(NZStr(oLib("ProcInBy"), "")) & ")")
            lblDateDue.Text = GetDateStr(NZDate(oLib("AssetDue")))
            ' Text is HTML-encoded first and CRLF is then turned into <br>. Reversing the order
            ' would encode the <br> tags as visible text.
            lblLoanComments.Text = Replace(Server.HtmlEncode(NZStr(oLib("LoanComments"), "")), vbCrLf, "<br>")
            Dim ABID As Integer = NZInt(oLib("AssetBookingID"), 0)
            ' Booking fields are filled only when a booking id is linked. lblNoRecords and
            ' pnlBookings are toggled so that exactly one of them shows.
            If ABID > 0 Then
                lblNoRecords.Visible = False
                pnlBookings.Visible = True
                lblFrom.Text = GetDateStr(CDate(oLib("DateFrom")))
                lblTo.Text = GetDateStr(CDate(oLib("DateTo")))
                lblReqOn.Text = GetDateStr(CDate(oLib("RequestDate")))
                lblReqComments.Text = Replace(Server.HtmlEncode(NZStr(oLib("RequestComments"), "")), vbCrLf, "<br>")
                ' The status comes from a separate GetAstBookStatus lookup by booking id, not from
                ' this query.
                lblStatus.Text = GetAstBookStatus(ABID, True)
                strDate = GetDateStr(NZDate(oLib("ProcessedDate")))
                lblProcOn.Text = strDate & IIf(StrComp(strDate, "-") = 0, "", " (Processed by:" & Server.HtmlEncode(NZStr(oLib("BookingProcBy"), "")) & ")")
                lblAdminComments.Text = Replace(Server.HtmlEncode(NZStr(oLib("AdminRequestComments"), "")), vbCrLf, "<br>")
            Else
                lblNoRecords.Visible = True
                pnlBookings.Visible = False
            End If
        End If
        SqlConnection1.Close()  'Closing Connection
        oLib = Nothing
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clicking Cancel posts back, and the registered script closes the popup.
        Me.ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
    End Sub
End Class
