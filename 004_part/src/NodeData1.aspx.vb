' Shows node data in a grid, filtered by a date range and a node ID range, and can download it as
' an HTML table with an Excel content type. The first load fills the filter boxes with a two-hour
' window ending now and node 1, and seeds the data source from them; later button clicks rebind
' the grid or export it.
Imports System.IO
Imports System.Web.UI

Public Partial Class NodeData1
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not IsPostBack Then
            StartDT_TextBox.Text = DateTime.Now().AddHours(-2)
            EndDT_TextBox.Text = DateTime.Now()
            StartNodeID_TextBox.Text = 1
            EndNodeID_TextBox.Text = 1

            ' Defaults are set only on the first request, copied from the boxes so the first query
            ' matches the shown filters.
            SqlDataSource1.SelectParameters("StartDT").DefaultValue = StartDT_TextBox.Text
            SqlDataSource1.SelectParameters("EndDT").DefaultValue = EndDT_TextBox.Text
            SqlDataSource1.SelectParameters("StartNodeID").DefaultValue = StartNodeID_TextBox.Text
            SqlDataSource1.SelectParameters("EndNodeID").DefaultValue = EndNodeID_TextBox.Text
        End If
    End Sub

    Protected Sub Export_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Export_Button.Click

        ' With paging off, every row is rendered into the file, not just the current page.
        GridView1.AllowPaging = False
        GridView1.DataBind()

        Response.Clear()
        Response.AddHeader("content-disposition", "attachment;filename=FileName.xls")
        Response.Charset = ""
        Response.ContentType = "application/vnd.xls"

        Dim stringWrite As New StringWriter()
        Dim htmlWrite As New HtmlTextWriter(stringWrite)

        GridView1.RenderControl(htmlWrite)
        Response.Write(stringWrite.ToString())
        ' Suppressing content after the flush keeps the rest of the page markup out of the
        ' download.
        Response.Flush() : Response.SuppressContent = True
        Response.End()

        GridView1.AllowPaging = True

    End Sub

    ''' <summary>
    ''' The empty override lets the export render the grid outside a server form, which the base
    ''' page would reject with an exception.
    ''' </summary>
    Public Overrides Sub VerifyRenderingInServerForm(ByVal control As Control)
    End Sub

    Protected Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

        GridView1.DataBind()

    End Sub
End Class
