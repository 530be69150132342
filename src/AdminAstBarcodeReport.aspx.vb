Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class AdminAstBarcodeReport
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        SqlConnection1 = New System.Data.SqlClient.SqlConnection()
    End Sub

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
                ViewState("SF") = "tblFAAssets.AssetID"
            End If
            If Len(Request.QueryString("SD")) > 0 Then
                ViewState("SD") = Request.QueryString("SD")
            Else
                ViewState("SD") = "ASC"
            End If
            ' SF is spliced into ORDER BY, so only letters, digits, underscore and dot are kept.
            ' Otherwise it sorts by AssetID.
            If Not Regex.IsMatch(CStr(ViewState("SF")), "^[A-Za-z0-9_.]+$") Then ViewState("SF") = "tblFAAssets.AssetID"
            ' This leaves SD as exactly ASC or DESC.
            ViewState("SD") = IIf(UCase(CStr(ViewState("SD"))) = "DESC", "DESC", "ASC")
            GenGrid()
        End If
    End Sub

    Private Sub GenGrid()
        Dim DA As SqlDataAdapter  'Data Adapter used to retrieve data
        Dim DS, DS2 As DataSet 'DataSet to put data in and then populat data grid
        Dim intRow, intQty As Integer
        Dim DR As DataRow
        Dim cmd As SqlCommand 'Command property
        Dim SQL As String 'SQL statement to use
        Dim strBarcode, strBarcodeDisp As String

        ' Only assets with a print quantity above zero get labels.
        SQL = "SELECT tblFAAssets.AssetID, tblFAAssets.Asset, tblFAFacilities.Facility, tblFAAssets.BarcodePrintQty FROM tblFAAssets LEFT OUTER JOIN tblFAFacilities ON tblFAAssets.FacilityID = tblFAFacilities.FacilityID " &
            "WHERE tblFAAssets.BarcodePrintQty>0 " &
            "ORDER BY " & ViewState("SF") & " " & ViewState("SD")

        cmd = New SqlCommand(SQL, SqlConnection1)

        DA = New SqlDataAdapter(cmd)
        DS = New DataSet()
        DS2 = New DataSet()

        DS.Tables.Add(New DataTable("tblBarcodes"))

        DA.Fill(DS.Tables(0))

        'Create new dataset for data
        DS2.Tables.Add(New DataTable("tblBarcodes"))
        DS2.Tables(0).Columns.Add(New DataColumn("Barcode"))
        DS2.Tables(0).Columns.Add(New DataColumn("BarcodeDisp"))

        For intRow = 0 To DS.Tables(0).Rows.Count - 1
            ' For example, AssetID 42 gives A000042 followed by GenAstChkSum(42), as the barcode
            ' list shows it. IDs above 999999 keep all their digits.
            strBarcode = "A" & Format(CInt(DS.Tables(0).Rows(intRow)("AssetID")), "000000") & GenAstChkSum(CInt(DS.Tables(0).Rows(intRow)("AssetID")))
            ' The asterisk form must be built before strBarcode is reused for the asset name label
            ' below.
            strBarcodeDisp = "*" & strBarcode & "*"
            strBarcode = DS.Tables(0).Rows(intRow)("Asset") & " - " & strBarcode
            ' Each copy is its own row, so a quantity of 3 gives three identical labels.
            For intQty = 1 To CInt(DS.Tables(0).Rows(intRow)("BarcodePrintQty"))
                DR = DS2.Tables(0).NewRow()
                ' The asterisk-wrapped code goes in Barcode and the name text in BarcodeDisp.
                DR("Barcode") = strBarcodeDisp
                DR("BarcodeDisp") = strBarcode
                DS2.Tables(0).Rows.Add(DR)
            Next

        Next

        DataGrid1.DataSource = DS2
        DataGrid1.DataBind()

        'Cleanup by setting variables to nothing to conserve resources
        DR = Nothing
        DA = Nothing
        DS = Nothing
        DS2 = Nothing
        cmd = Nothing

    End Sub

End Class
