' Loads one of two fixed trace log files into TextBox1, picked by the raw query string of the
' request, such as NODECONFIG or SITESETTINGS.
Imports System.IO
Imports System.Web
Imports System.Web.UI

Public Class LogData
    Inherits System.Web.UI.Page

    Protected WithEvents TextBox1 As Global.System.Web.UI.WebControls.TextBox

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Try
            Dim QueryString As String = ""
            If ClientQueryString <> "" Then
                ' ClientQueryString normally comes without the question mark, but trimming it
                ' keeps the match working if one is present; any value other than the two names
                ' leaves the box untouched.
                QueryString = ClientQueryString.TrimStart("?"c)
            End If
            If QueryString = "" Then Exit Sub
            If QueryString = "NODECONFIG" Then
                Dim strFile As System.IO.StreamReader
                strFile = New System.IO.StreamReader("c:\\WGRlog\\NodeConfig_Trace.txt")
                ' The Finally closes the reader even when reading fails, so the file handle is
                ' released before the outer Catch absorbs the error.
                Try
                    TextBox1.Text = strFile.ReadToEnd
                Finally
                    strFile.Close()
                End Try
            ElseIf QueryString = "SITESETTINGS" Then
                Dim strFile As System.IO.StreamReader
                strFile = New System.IO.StreamReader("c:\\WGRlog\\SiteSettings_Trace.txt")
                Try
                    TextBox1.Text = strFile.ReadToEnd
                Finally
                    strFile.Close()
                End Try
            End If
        Catch ex As Exception

        End Try

    End Sub

End Class
