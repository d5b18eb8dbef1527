Public Class Site
    Inherits System.Web.UI.MasterPage

    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager

    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    Protected WithEvents Menu1 As Global.Syncfusion.Web.UI.WebControls.Tools.Menu

    Protected WithEvents ContentPlace_Main As Global.System.Web.UI.WebControls.ContentPlaceHolder

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
End Class
