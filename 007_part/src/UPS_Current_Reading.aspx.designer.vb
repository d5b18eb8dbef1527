Partial Public Class UPS_Current_Reading

    '''<summary>
    '''Export_Button control.
    '''</summary>
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Button1 control.
    '''</summary>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''GridGroupingControl_WBC control.
    '''</summary>
    Protected WithEvents GridGroupingControl_WBC As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridGroupingControl

    '''<summary>
    '''UpdatePanel11 control.
    '''</summary>
    Protected WithEvents UpdatePanel11 As Global.System.Web.UI.UpdatePanel

    '''<summary>
    '''SqlDataSource1 control.
    '''</summary>
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource

End Class
