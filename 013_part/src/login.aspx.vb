' Checks the login control's credentials through forms authentication; on success it issues a
' non-persistent cookie and redirects back, and each load focuses the user name box.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI.Page

Partial Public Class login
    Inherits System.Web.UI.Page

    Protected Sub Login1_Authenticate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.AuthenticateEventArgs) Handles Login1.Authenticate
        ' Check if password is authentic
        If FormsAuthentication.Authenticate(Login1.UserName, Login1.Password) Then

            e.Authenticated = True

            ' Redirect so that next page knows you are logged in
            FormsAuthentication.RedirectFromLoginPage(Login1.UserName, False)
        Else
            e.Authenticated = False

        End If


    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim myTextBox As TextBox
        ' If FindControl returns Nothing, the Focus call throws.
        myTextBox = CType(Login1.FindControl("UserName"), TextBox)
        myTextBox.Focus()
    End Sub
End Class
