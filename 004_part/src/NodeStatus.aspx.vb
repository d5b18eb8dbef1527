' Code-behind for a page that logs when loading starts and completes, and shades grid rows light
' gray when their TimeStamp value is blank.
Partial Class NodeStatus_freezer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Each page instance creates its own logger, which both lifecycle handlers share.
    ''' </summary>
    Dim globalObject As New CGlobal()

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", "NodeStatus.aspx.vb")
    End Sub

    Protected Sub GridView1_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowCreated
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' A Nothing value skips the shading. A database null still passes this check and
            ' prints as "", so that row turns gray.
            If Not DataBinder.Eval(e.Row.DataItem, "TimeStamp") Is Nothing Then
                If DataBinder.Eval(e.Row.DataItem, "TimeStamp").ToString = "" Then
                    e.Row.BackColor = Drawing.Color.LightGray
                End If
            End If

        End If
    End Sub

    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "TALVITRAWebApp", "NodeStatus.aspx.vb")
    End Sub
End Class
