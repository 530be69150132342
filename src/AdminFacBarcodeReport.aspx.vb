Public Class AdminFacBarcodeReport
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents SqlConnection1 As System.Data.SqlClient.SqlConnection

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SqlConnection1.ConnectionString = ConnStr
        If Not Page.IsPostBack Then
            If Len(Request.QueryString("SF")) > 0 Then
                ViewState("SF") = Request.QueryString("SF")
            Else
                ViewState("SF") = "tblFAFacilities.FacilityID"
            End If
            If Len(Request.QueryString("SD")) > 0 Then
                ViewState("SD") = Request.QueryString("SD")
            Else
                ViewState("SD") = "ASC"
            End If
            GenGrid()
        End If
    End Sub

    Private Sub GenGrid()
        Dim SortFld As String = CStr(ViewState("SF"))
        ' The sort field is joined into the ORDER BY text, so only letters, digits, underscores
        ' and dots are accepted; a missing or other value falls back to the facility ID.
        If SortFld Is Nothing OrElse Not System.Text.RegularExpressions.Regex.IsMatch(SortFld, "^[A-Za-z_][A-Za-z0-9_.]*$") Then
            SortFld = "tblFAFacilities.FacilityID"
        End If
        Dim SortDir As String = "ASC"
        ' Any value but DESC, in any case, sorts ascending.
        If UCase(CStr(ViewState("SD"))) = "DESC" Then SortDir = "DESC"
        Dim SqlCommand As String = "SELECT FacilityID, Facility, Location, BarcodePrintQty FROM tblFAFacilities WHERE BarcodePrintQty > 0 " & _
                    "ORDER BY " & SortFld & " " & SortDir
        Dim myCommand As New System.Data.SqlClient.SqlCommand(SqlCommand, SqlConnection1)
        Dim MyDA As New System.Data.SqlClient.SqlDataAdapter(myCommand)
        Dim DS As New DataSet
        Dim DS2 As New DataSet
        Dim RowNdx As Integer
        Dim i As Integer
        Dim DR As DataRow
        Dim FacID As String
        Dim Barcode As String
        Dim BarcodeDisp As String

        DS.Tables.Add(New DataTable("tblBarcodes"))
        MyDA.Fill(DS.Tables(0))

        DS2.Tables.Add(New DataTable("tblBarcodes"))
        DS2.Tables(0).Columns.Add(New DataColumn("Barcode"))
        DS2.Tables(0).Columns.Add(New DataColumn("BarcodeDisp"))

        For RowNdx = 0 To (DS.Tables(0).Rows.Count - 1)
            ' Facility 42 gives F000042 followed by its check characters, as the barcode list shows
            ' it; IDs above 999999 keep all their digits, so the ID simply grows longer.
            FacID = "F" & Format(CInt(DS.Tables(0).Rows(RowNdx).Item("FacilityID")), "000000") & _
                sqlFAMgmtFunctions.GenFacChkSum(CInt(DS.Tables(0).Rows(RowNdx).Item("FacilityID")))
            ' Only the barcode value carries the asterisks; the caption text shows the bare ID
            ' after the facility name.
            Barcode = "*" & FacID & "*"
            BarcodeDisp = DS.Tables(0).Rows(RowNdx).Item("Facility") & " - " & FacID
            ' One grid row per requested copy, so a quantity of 3 gives the same label three
            ' times; the query's filter means each listed facility yields at least one row.
            For i = 1 To CInt(DS.Tables(0).Rows(RowNdx).Item("BarcodePrintQty"))
                DR = DS2.Tables(0).NewRow
                DR("Barcode") = Barcode
                DR("BarcodeDisp") = BarcodeDisp
                DS2.Tables(0).Rows.Add(DR)
            Next
        Next
        DataGrid1.DataSource = DS2
        DataGrid1.DataBind()
        DR = Nothing
        MyDA = Nothing
        DS = Nothing
        DS2 = Nothing
        myCommand = Nothing
    End Sub

End Class
