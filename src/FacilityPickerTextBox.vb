' A web server control for choosing a facility. A read-only text box shows the facility name,
' while a hidden input holds its numeric ID. Setting FacilityID looks up the name in the database
' and stores either the ID or -1 in the hidden field. The facility-type, target-type and date
' filters are kept in view state under keys that end with the control's ClientID. At render time
' the child controls are sized and styled from the outer control, and the image gets an onclick
' script from PopUpCode whose query string carries the client IDs of the text box and the hidden
' field, along with the filters. A TextChanged on the text box is raised again as OnChange.
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.Data.SqlClient

<ToolboxData("<{0}:FacilityPickerTextBox runat=server></{0}:FacilityPickerTextBox>")> _
<DefaultProperty("FacilityID")> _
Public Class FacilityPickerTextBox
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' The hidden input is the only store of the selected ID, and the FacilityID getter reads it
    ''' back.
    ''' </summary>
    Private hfld As HtmlInputHidden = New HtmlInputHidden()
    ''' <summary>
    ''' Declared WithEvents so that txtDisplay_TextChanged can handle its TextChanged event.
    ''' </summary>
    Private WithEvents txtDisplay As TextBox = New TextBox()
    Private img As Image = New Image()
    Public Event OnChange As System.EventHandler

    ''' <summary>
    ''' Returns True only when a positive ID matches a row, and then sets DispOutput to the trimmed
    ''' Facility column. Any error jumps to L0 with the result left False. For zero or negative IDs
    ''' no query runs.
    ''' </summary>
    Private Function GetDispData(ByVal FacilityID As Integer, ByRef DispOutput As String) As Boolean
        On Error GoTo L0
        Dim comm As SqlCommand
        Dim conn As SqlConnection
        Dim DR As SqlDataReader
        If FacilityID > 0 Then
            conn = New SqlConnection(ConnStr)
            comm = New SqlCommand("SELECT Facility FROM tblFAFacilities WHERE (FacilityID=@FacilityID)", conn)
            comm.Parameters.AddWithValue("@FacilityID", FacilityID)
            conn.Open()
            ' SingleRow means that at most the first matching row is read.
            DR = comm.ExecuteReader(CommandBehavior.SingleRow)
            If DR.Read Then
                DispOutput = Trim(DR("Facility"))
                GetDispData = True
            End If
            DR.Close()
            conn.Close()
        End If
' Reached both after normal completion and after an error, so the reader and the connection are
' closed on either path.
L0:
        If DR IsNot Nothing Then DR.Close()
        If conn IsNot Nothing Then conn.Close()
        DR = Nothing
        comm = Nothing
        conn = Nothing
    End Function

    Enum TargetType
        NoFilter = 0
        UserTarget = 1
        AdminTarget = 2
    End Enum

    <Bindable(True), _
   Category("Data")> _
    Property FacilityID() As Integer
        Get
            ' If the hidden value cannot convert to Integer, for example when it is empty, the
            ' error is skipped and the following Return -1 runs.
            On Error Resume Next
            EnsureChildControls()
            Return hfld.Value
            Return -1
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            EnsureChildControls()

            ' Example: setting 42 with a matching row puts its name in the text box and 42 in the
            ' hidden field. With no match, the hidden field becomes -1 and the text box keeps its
            ' previous text.
            If Value > 0 Then
                If GetDispData(Value, txtDisplay.Text) Then
                    hfld.Value = Value
                Else
                    hfld.Value = -1
                End If
            Else
                ' Zero or negative clears both the display and the stored ID.
                txtDisplay.Text = ""
                hfld.Value = -1
            End If
        End Set
    End Property

    <Bindable(True), _
Category("Data")> _
    Property FilterFacilityType() As String
        Get
            On Error Resume Next
            EnsureChildControls()
            ' PopUpCode adds this value as Type only when it is non-empty.
            Return ViewState("FFT" & ClientID)
            Return ""
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            EnsureChildControls()
            ViewState("FFT" & ClientID) = Value
        End Set
    End Property

    <Bindable(True), _
Category("Data")> _
    Property FilterTargetType() As TargetType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' When nothing is stored, Nothing converts to 0, which is NoFilter.
            Return ViewState("FTT" & ClientID)
            Return TargetType.NoFilter
        End Get
        Set(ByVal Value As TargetType)
            On Error Resume Next
            EnsureChildControls()
            ' Any value outside the three members is stored as 0. For example, CType(7,
            ' TargetType) becomes NoFilter. PopUpCode sends the stored number as Tgt.
            Select Case Value
                Case TargetType.NoFilter, TargetType.UserTarget, TargetType.AdminTarget
                    ViewState("FTT" & ClientID) = Value
                Case Else
                    ViewState("FTT" & ClientID) = 0
            End Select
        End Set
    End Property

    <Bindable(True), _
Category("Data")> _
    Property FilterDateFrom() As DateTime
        Get
            On Error Resume Next
            EnsureChildControls()
            If Len(ViewState("DTFR") & ClientID) > 0 Then
                Return ViewState("DTFR" & ClientID)
            Else
                Return Nothing
            End If
            Return Nothing
        End Get
        Set(ByVal Value As DateTime)
            On Error Resume Next
            EnsureChildControls()
            If Value <> Nothing Then
                ' Stored as text in the "d MMM yyyy hh:mm tt" pattern. The getter converts it
                ' back, and PopUpCode sends that same text as DTFR. Nothing, meaning
                ' DateTime.MinValue, is stored as an empty string.
                ViewState("DTFR" & ClientID) = Format(Value, "d MMM yyyy hh:mm tt")
            Else
                ViewState("DTFR" & ClientID) = ""
            End If
        End Set
    End Property

    <Bindable(True), _
Category("Data")> _
    Property FilterDateTo() As DateTime
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An empty stored string means the filter is unset, and the getter returns Nothing.
            If Len(ViewState("DTTO" & ClientID)) > 0 Then
                Return ViewState("DTTO" & ClientID)
            Else
                Return Nothing
            End If
            Return Nothing
        End Get
        Set(ByVal Value As DateTime)
            On Error Resume Next
            EnsureChildControls()
            If Value <> Nothing Then
                ViewState("DTTO" & ClientID) = Format(Value, "d MMM yyyy hh:mm tt")
            Else
                ViewState("DTTO" & ClientID) = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passed to the popup as hid so that the popup page can locate the hidden input in the client
    ''' page.
    ''' </summary>
    <Bindable(False), Category("Appearance")> _
    ReadOnly Property HiddenFieldClientID() As String
        Get
            EnsureChildControls()
            Return hfld.ClientID
        End Get
    End Property

    <Category("Appearance"), Bindable(True)> _
    ReadOnly Property Text() As String
        Get
            EnsureChildControls()
            ' Holds the display name, not the ID.
            Return txtDisplay.Text
        End Get
    End Property

    ''' <summary>
    ''' Passed to the popup as tid.
    ''' </summary>
    <Bindable(False), Category("Appearance")> _
    ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            Return txtDisplay.ClientID
        End Get
    End Property

    <Bindable(True), Category("Appearance")> _
    Property PickerImageUrl() As String
        Get
            Return img.ImageUrl
        End Get
        Set(ByVal value As String)
            img.ImageUrl = value
        End Set
    End Property

    <Bindable(True), Category("Appearance")> _
    Property PickerImageCssClass() As String
        Get
            Return img.CssClass
        End Get
        Set(ByVal value As String)
            img.CssClass = value
        End Set
    End Property

    <Category("Behavior"), Bindable(True)> _
    Property AutoPostBack() As Boolean
        Get
            Return txtDisplay.AutoPostBack
        End Get
        Set(ByVal value As Boolean)
            txtDisplay.AutoPostBack = value
        End Set
    End Property

    <Category("Behavior"), Bindable(True)> _
    Overloads Overrides Property Enabled() As Boolean
        Get
            ' Always True. The setter throws for any value, so ReadOnly is the way to lock the
            ' picker.
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Throw New Exception("Cannot disable control - this behaviour is by design")
        End Set
    End Property

    <Bindable(True), Category("Behavior")> _
    Property [ReadOnly]() As Boolean
        Get
            On Error Resume Next
            ' When the value was never set, Nothing converts to False, so the picker is editable
            ' by default.
            Return ViewState("RO" & ClientID)
            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("RO" & ClientID) = Value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        On Error Resume Next
        EnsureChildControls()
        ' A pixel width leaves 30 pixels for the image. For example, 200px gives a 170px text box.
        ' Other unit types are copied unchanged.
        If Not Width.IsEmpty Then
            Select Case Width.Type
                Case UnitType.Pixel
                    txtDisplay.Width = Unit.Pixel(Width.Value - 30)
                Case Else
                    txtDisplay.Width = Width
            End Select
        Else ' In case no width specified
            txtDisplay.Width = Width
        End If
        txtDisplay.Height = Height
        txtDisplay.CssClass = CssClass
        ' In read-only mode the text box is disabled and the image is hidden, so the popup cannot
        ' be opened.
        If Not [ReadOnly] Then
            txtDisplay.Enabled = True
            img.ToolTip = "Click here to open facility picker dialog"
            img.Attributes.Add("OnClick", PopUpCode)
        Else
            txtDisplay.Enabled = False
            img.Visible = False
        End If

        ' The base render writes the outer tag and then the children in Controls order: hidden
        ' field, text box, image.
        MyBase.Render(output)
    End Sub

    Protected Overrides Sub CreateChildControls()
        ' Fixed IDs inside this naming container give the predictable ClientIDs used by PopUpCode.
        hfld.ID = "hfld"
        Controls.Add(hfld)
        txtDisplay.ID = "txtDisplay"
        Controls.Add(txtDisplay)
        Controls.Add(img)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' Applied on every load, so text can only arrive through the popup or the FacilityID
        ' setter.
        txtDisplay.ReadOnly = True
    End Sub

    Public Sub PopUpSelection()
        'use this method if you want the picker to pop up on page load i.e. the user always picks the facility first before doing anything else related to the facility.
        Page.Response.Write("<script>" & PopUpCode() & "</script>")
    End Sub

    Private Function PopUpCode() As String
        ' The query string carries tid and hid, then PostBack=y when AutoPostBack is on, then Tgt,
        ' then Type, DTFR and DTTO only when they are non-empty. The date values are read straight
        ' from view state rather than through the properties.
        Dim retval As String = sqlFAMgmtFunctions.JSPopupWindowCall(IGWebAppSecure.Main.GetReqAppPath() & "/FacAssetMgmt/Pickers/FacilityPicker.aspx?tid=" & TextboxClientID & "&hid=" & HiddenFieldClientID & _
                IIf(txtDisplay.AutoPostBack, "&PostBack=y", "") & _
                "&Tgt=" & FilterTargetType & _
                IIf(Len(FilterFacilityType) > 0, "&Type=" & FilterFacilityType, "") & _
                IIf(Len(ViewState("DTFR" & ClientID)) > 0, "&DTFR=" & ViewState("DTFR" & ClientID), "") & _
                IIf(Len(ViewState("DTTO" & ClientID)) > 0, "&DTTO=" & ViewState("DTTO" & ClientID), ""), "winPicker", 400, 570, True, True)
        Return retval
    End Function

    Private Sub txtDisplay_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDisplay.TextChanged
        ' Raised on postback whenever the text box reports TextChanged.
        RaiseEvent OnChange(Me, e)
    End Sub

End Class
