' Partial web page class whose load handler and SaveProfile handler both have empty bodies.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Profile


Partial Public Class MobileTest
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    ''' <summary>
    ''' It has no Handles clause, so it runs only when attached to an event elsewhere.
    ''' </summary>
    Public Sub SaveProfile(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
End Class
