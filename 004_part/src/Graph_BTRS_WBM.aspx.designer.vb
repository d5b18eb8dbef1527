Partial Public Class Graph_BTRS_WBM

    '''<summary>
    '''WaitingPopup1 control.
    '''</summary>
    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup

    '''<summary>
    '''Button1 control.
    '''</summary>
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''AllNodes_CheckBox control.
    '''</summary>
    Protected WithEvents AllNodes_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Add_Button control.
    '''</summary>
    Protected WithEvents Add_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''StartNodeID_DropDownList control.
    '''</summary>
    Protected WithEvents StartNodeID_DropDownList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Label1 control.
    '''</summary>
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''SelectedNodeID_TextBox control.
    '''</summary>
    Protected WithEvents SelectedNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''FilteredTextBoxExtender1 control.
    '''</summary>
    Protected WithEvents FilteredTextBoxExtender1 As Global.AjaxControlToolkit.FilteredTextBoxExtender

    '''<summary>
    '''Label4 control.
    '''</summary>
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label5 control.
    '''</summary>
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''StartDT_TextBox control.
    '''</summary>
    Protected WithEvents StartDT_TextBox As Global.Syncfusion.Web.UI.WebControls.Shared.DropDownCalendarControl

    '''<summary>
    '''StartTime_DropDownList control.
    '''</summary>
    Protected WithEvents StartTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''EndDT_TextBox control.
    '''</summary>
    Protected WithEvents EndDT_TextBox As Global.Syncfusion.Web.UI.WebControls.Shared.DropDownCalendarControl

    '''<summary>
    '''EndTime_DropDownList control.
    '''</summary>
    Protected WithEvents EndTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''AutoScale_CheckBox control.
    '''</summary>
    Protected WithEvents AutoScale_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Min_TextBox control.
    '''</summary>
    Protected WithEvents Min_TextBox As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Tooltip_CheckBox control.
    '''</summary>
    Protected WithEvents Tooltip_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Max_TextBox control.
    '''</summary>
    Protected WithEvents Max_TextBox As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''Legend_CheckBox control.
    '''</summary>
    Protected WithEvents Legend_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''YAXISZOOM_CheckBox control.
    '''</summary>
    Protected WithEvents YAXISZOOM_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Label3 control.
    '''</summary>
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''AddNode_Button control.
    '''</summary>
    Protected WithEvents AddNode_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Remove_Button control.
    '''</summary>
    Protected WithEvents Remove_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''ResetZoom_Button control.
    '''</summary>
    Protected WithEvents ResetZoom_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Label6 control.
    '''</summary>
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Label7 control.
    '''</summary>
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Battery_CheckBox control.
    '''</summary>
    Protected WithEvents Battery_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Temperature_CheckBox control.
    '''</summary>
    Protected WithEvents Temperature_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Sequence_CheckBox control.
    '''</summary>
    Protected WithEvents Sequence_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''RSSI_CheckBox control.
    '''</summary>
    Protected WithEvents RSSI_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Log_CheckBox control.
    '''</summary>
    Protected WithEvents Log_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''Menu1 control.
    '''</summary>
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu

    '''<summary>
    '''Panel1 control.
    '''</summary>
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''SqlDataSource1 control.
    '''</summary>
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource

    '''<summary>
    '''Chart1 control.
    '''</summary>
    Protected WithEvents Chart1 As Global.Syncfusion.Web.UI.WebControls.Chart.ChartWebControl

    '''<summary>
    '''ErrorDisplay_Label control.
    '''</summary>
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel

End Class
