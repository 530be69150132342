Imports System.Data
Imports System.Data.SqlClient

Public Class FacilityReport
    Inherits System.Web.UI.Page
    Private sqlCon As SqlConnection
    Private dt As New DataTable
    Dim conString
    Private strConnString As String


    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load


    End Sub

    ''' <summary>
    ''' Page_Load does nothing, so rptframe gets a source only when this click runs.
    ''' </summary>
    Protected Sub btnGen_Click(sender As Object, e As EventArgs) Handles btnGen.Click

        Dim type As String
        ' The dates are appended with "&", so the CrytalReport_Request result must already carry a
        ' query string.
        Dim strDtl() As String = {BizCubeMain.PrintMain.CrytalReport_Request(RID.Value), "&@DateFrom=", Server.UrlEncode(txtdatefrom.Text), "&@DateTo=", Server.UrlEncode(txtdateto.Text)}
        ' Join with an empty separator just concatenates the pieces, and UrlEncode turns a slash
        ' in the date text into %2f so it stays one query value.
        type = Join(strDtl, "")
        ' The browser, not this page, fetches the report once rptframe renders with this Src.
        rptframe.Attributes.Item("Src") = type


    End Sub


End Class
