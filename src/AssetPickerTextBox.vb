' A web server control for choosing an asset: a read-only text box shows the asset's name, a
' hidden field holds its numeric ID, and an image opens a popup picker page. Setting AssetID looks
' up the name through GetDispData and fills both fields, and reading it parses the hidden field.
' Filter settings are kept in ViewState under keys ending in ClientID and are passed as query
' values in the URL that PopUpCode builds. Most members call EnsureChildControls before using the
' child controls, and Render sizes the text box and wires the image click unless ReadOnly is set.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("AssetID"), _
    ToolboxData("<{0}:AssetPickerTextBox runat=server></{0}:AssetPickerTextBox>")> _
Public Class AssetPickerTextBox
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' Raised from the text box's TextChanged handler, so it fires only when the shown asset name
    ''' changed between requests.
    ''' </summary>
    Public Event OnChange As EventHandler
    Enum TargetType
        NoFilter
        UserTarget
        AdminTarget
    End Enum

    ''' <summary>
    ''' Holds the selected asset ID as text, with -1 meaning none. Its client ID goes into the
    ''' picker URL so the picker can write the chosen ID into it.
    ''' </summary>
    Private hfld As New System.Web.UI.HtmlControls.HtmlInputHidden
    Private WithEvents txtDisplay As New TextBox
    Private img As New System.Web.UI.WebControls.Image
    ''' <summary>
    ''' Returns True only when a row with this ID exists, and then writes the trimmed Asset name
    ''' into DispOutput by reference. If AssetID is 0 or less it returns False without touching
    ''' DispOutput. Any error jumps to L0 and returns whatever Status held.
    ''' </summary>
    Private Function GetDispData(ByVal AssetID As Integer, ByRef DispOutput As String) As Boolean
        Dim Status As Boolean
        On Error GoTo L0
        Dim Comsel As SqlCommand
        Dim Contype As SqlConnection
        Dim Ret As SqlDataReader

        If AssetID > 0 Then
            Contype = New SqlConnection(modData.ConnStr)
            Comsel = New SqlCommand("SELECT Asset FROM tblFAAssets WHERE (AssetID=@AssetID)", Contype)
            Comsel.Parameters.AddWithValue("@AssetID", AssetID)

            Contype.Open()
            Ret = Comsel.ExecuteReader(CommandBehavior.SingleRow)

            If Ret.Read Then
                DispOutput = Trim(CStr(Ret.Item("Asset")))
                Status = True
            End If
            Ret.Close()
            Contype.Close()
        End If

' Both the normal path and the error path reach this point, so the reader and connection are
' closed in either case.
L0:
        If Ret IsNot Nothing Then Ret.Close()
        If Contype IsNot Nothing Then Contype.Close()
        Ret = Nothing
        Comsel = Nothing
        Contype = Nothing
        Return Status

    End Function

    <Category("Data"), Bindable(True)>
    Public Property AssetID As Integer
        Get
            ' If hfld.Value is empty or not numeric, CInt fails, Resume Next moves on, and the
            ' getter returns -1.
            On Error Resume Next
            EnsureChildControls()
            Return CInt(hfld.Value)
            Return -1
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            EnsureChildControls()
            If value > 0 Then
                ' txtDisplay.Text is passed ByRef, so a found name lands directly in the text box.
                ' For example, setting 42 with no matching row leaves empty text and a hidden
                ' value of "-1".
                If GetDispData(value, txtDisplay.Text) Then
                    hfld.Value = CStr(value)
                Else
                    txtDisplay.Text = ""
                    hfld.Value = CStr(-1)
                End If
            Else
                txtDisplay.Text = ""
                hfld.Value = CStr(-1)
            End If
        End Set
    End Property

    <Bindable(True), Category("Data")>
    Public Property FilterAssetType As String
        Get
            On Error Resume Next
            EnsureChildControls()
            ' The second Return runs only if the first statement raises an error.
            Return CStr(Me.ViewState("FFAT" & Me.ClientID))
            Return ""
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("FFAT" & Me.ClientID) = value
        End Set
    End Property
    <Category("Data"), Bindable(True)>
    Public Property FilterTargetType As TargetType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' When nothing is stored, the conversion gives 0, which is NoFilter.
            Return CType(Me.ViewState("FTT" & Me.ClientID), TargetType)
            Return TargetType.NoFilter
        End Get
        Set(ByVal value As TargetType)
            On Error Resume Next
            EnsureChildControls()
            ' Any value outside the three members, such as CType(7, TargetType), is stored as 0
            ' (NoFilter).
            Select Case value
                Case TargetType.NoFilter, TargetType.UserTarget, TargetType.AdminTarget
                    Me.ViewState("FTT" & Me.ClientID) = value
                Case Else
                    Me.ViewState("FTT" & Me.ClientID) = 0
            End Select
        End Set
    End Property
    <Bindable(True), Category("Data")>
    Public Property FilterDateFrom As Date
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Dates are stored as formatted strings, so PopUpCode can put them in the URL as they
            ' are. An empty string means unset, and the getter then returns the default Date.
            If Len(ViewState("DTFR" & Me.ClientID)) > 0 Then
                Return CType(Me.ViewState("DTFR" & Me.ClientID), Date)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Date)
            On Error Resume Next
            EnsureChildControls()
            ' Assigning the default Date clears the filter rather than storing it.
            If value <> Nothing Then
                Me.ViewState("DTFR" & Me.ClientID) = Format(value, "d MMM yyyy hh:mm tt")
            Else
                Me.ViewState("DTFR" & Me.ClientID) = ""
            End If
        End Set
    End Property
    <Bindable(True), Category("Data")>
    Public Property FilterDateTo As Date
        Get
            On Error Resume Next
            EnsureChildControls()
            If Len(Me.ViewState("DTTO" & Me.ClientID)) > 0 Then
                ' The stored string is converted to Date implicitly, using the same format it was
                ' written with.
                Return Me.ViewState("DTTO" & Me.ClientID)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Date)
            On Error Resume Next
            EnsureChildControls()
            If value <> Nothing Then
                Me.ViewState("DTTO" & Me.ClientID) = Format(value, "d MMM yyyy hh:mm tt")
            Else
                Me.ViewState("DTTO" & Me.ClientID) = ""
            End If
        End Set
    End Property
    <Bindable(False), Category("Appearance")>
    Public ReadOnly Property HiddenFieldClientID As String
        Get
            EnsureChildControls()
            Return hfld.ClientID
        End Get
    End Property

    <Bindable(True), Category("Appearance")>
    Public ReadOnly Property Text As String
        Get
            EnsureChildControls()
            Return txtDisplay.Text
        End Get
    End Property

    <Bindable(False), Category("Appearance")>
    Public ReadOnly Property TextboxClientID As String
        Get
            EnsureChildControls()
            Return txtDisplay.ClientID
        End Get
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerImageUrl As String
        Get
            Return img.ImageUrl
        End Get
        Set(ByVal value As String)
            img.ImageUrl = value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerImageCssClass As String
        Get
            Return img.CssClass
        End Get
        Set(ByVal value As String)
            img.CssClass = value
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Property AutoPostBack As Boolean
        Get
            Return txtDisplay.AutoPostBack
        End Get
        Set(ByVal value As Boolean)
            txtDisplay.AutoPostBack = value
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Overrides Property Enabled As Boolean
        Get
            ' Always reports True, and the setter throws. Locking the control is done through
            ' ReadOnly instead.
            Return True
        End Get
        Set(ByVal value As Boolean)
            Throw New Exception("Cannot disable control - this behaviour is by design")
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Property [ReadOnly] As Boolean
        Get
            On Error Resume Next
            ' When nothing is stored, CBool(Nothing) is False, so the control is editable by
            ' default.
            Return CBool(ViewState("RO" & Me.ClientID))
            Return True
        End Get
        Set(ByVal value As Boolean)
            ViewState("RO" & Me.ClientID) = value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        On Error Resume Next

        EnsureChildControls()

        ' For a pixel width the text box is 30 pixels narrower than the control, which leaves room
        ' for the image: 200px gives 170px. Other unit types pass through unchanged.
        If Not Width.IsEmpty Then
            Select Case Width.Type
                Case UnitType.Pixel
                    txtDisplay.Width = Unit.Pixel(CInt(Width.Value - 30))
                Case Else
                    txtDisplay.Width = Width
            End Select
        Else
            txtDisplay.Width = Width
        End If
        txtDisplay.Height = Height
        txtDisplay.CssClass = CssClass

        ' When editable, the image gets an onclick that opens the picker. When ReadOnly, the text
        ' box is disabled and the image is hidden, so no picking is possible.
        If Not [ReadOnly] Then
            txtDisplay.Enabled = True
            img.ToolTip = "Click here to open asset picker dialog"
            img.Attributes.Add("OnClick", PopUpCode())
        Else
            txtDisplay.Enabled = False
            img.Visible = False
        End If

        MyBase.Render(output)

    End Sub

    Protected Overrides Sub CreateChildControls()
        ' Fixed IDs keep the child client IDs stable across requests, and the picker URL and the
        ' posted values depend on those IDs.
        hfld.ID = "hfld"
        Controls.Add(hfld)

        txtDisplay.ID = "txtDisplay"
        Controls.Add(txtDisplay)
        Controls.Add(img)

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' Set on every load, so the name can't be typed into the box and only the picker supplies
        ' a value.
        txtDisplay.ReadOnly = True
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Writes a script block straight into the response, which opens the picker when the page
    ''' loads.
    ''' </summary>
    Public Sub PopUpSelection()
        Page.Response.Write("<script>" & PopUpCode() & "</script>")

    End Sub
    ''' <summary>
    ''' Builds the picker URL from the IGWAS_AppPath setting. tid and hid carry the client IDs to
    ''' fill and Tgt carries the numeric target type, for example UserTarget gives Tgt=1. PostBack=y
    ''' is added when AutoPostBack is on. Type, DTFR and DTTO are added only when they are
    ''' non-empty.
    ''' </summary>
    Private Function PopUpCode() As String
        Dim Res As String

        Res = sqlFAMgmtFunctions.JSPopupWindowCall( _
            System.Configuration.ConfigurationManager.AppSettings("IGWAS_AppPath") & "/FacAssetMgmt/Pickers/AssetPicker.aspx?tid=" & TextboxClientID & "&hid=" & HiddenFieldClientID & IIf(txtDisplay.AutoPostBack, "&PostBack=y", "") & "&Tgt=" & FilterTargetType & IIf(Len(FilterAssetType) > 0, "&Type=" & FilterAssetType, "") _
            & IIf(Len(ViewState("DTFR" & Me.ClientID)) > 0, "&DTFR=" & ViewState("DTFR" & Me.ClientID), "") _
            & IIf(Len(ViewState("DTTO" & Me.ClientID)) > 0, "&DTTO=" & ViewState("DTTO" & Me.ClientID), "") _
            , "winPicker", 400, 570, True, True)
        Return Res
    End Function

    Private Sub txtDisplay_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDisplay.TextChanged
        RaiseEvent OnChange(Me, e)
    End Sub
End Class
