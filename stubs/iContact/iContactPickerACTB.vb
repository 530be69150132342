' Stand-in for iContact.iContactPickerACTB: a text box where a contact's display name is typed; RoleID is looked up from it.
Imports System.Web.UI.WebControls

Namespace iContact
    Public Class iContactPickerACTB
        Inherits TextBox

        ''' <summary>Raised on postback when the typed name changed (RoleID is already looked up then).</summary>
        Public Event OnChange As EventHandler

        Public Property RoleID As Integer
            Get
                Return CInt(If(ViewState("RoleID"), 0))
            End Get
            Set(value As Integer)
                ViewState("RoleID") = value
                Dim v = If(value > 0, Scalar("SELECT P.DisplayName FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @r", "@r", value), Nothing)
                Text = If(v Is Nothing, "", CStr(v))
            End Set
        End Property

        ''' <summary>The login of the person holding RoleID; 0 when none.</summary>
        Public ReadOnly Property LoginID As Integer
            Get
                If RoleID <= 0 Then Return 0
                Dim v = Scalar("SELECT P.LoginID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE R.RoleID = @r", "@r", RoleID)
                Return If(v Is Nothing, 0, CInt(v))
            End Get
        End Property

        Protected Overrides Sub OnTextChanged(e As EventArgs)
            MyBase.OnTextChanged(e)
            ViewState("RoleID") = FindRoleID(Text)
            RaiseEvent OnChange(Me, e)
        End Sub

        ''' <summary>A person's role by display name (personal role first), else the personal role of a login of that name.</summary>
        Private Shared Function FindRoleID(name As String) As Integer
            name = If(name, "").Trim()
            If name = "" Then Return 0
            Dim dt = Query("SELECT R.RoleID, R.Organisation FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.DisplayName = @n ORDER BY R.RoleID", "@n", name)
            For Each r As DataRow In dt.Rows
                If IsDBNull(r("Organisation")) OrElse CStr(r("Organisation")) = "" Then Return CInt(r("RoleID"))
            Next
            If dt.Rows.Count > 0 Then Return CInt(dt.Rows(0)("RoleID"))
            Return GetRoleID(IGWebAppSecure.Main.GetLoginID(name))
        End Function
    End Class
End Namespace
