Option Strict On
Option Explicit On

'''<summary>
'''Table class.
'''</summary>
Partial Public Class Table

    '''<summary>
    '''WaitingPopup1 control.
    '''</summary>
    Protected WithEvents WaitingPopup1 As Global.Syncfusion.Web.UI.WebControls.Shared.WaitingPopup

    '''<summary>
    '''Label4 control.
    '''</summary>
    Protected WithEvents Label4 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''StartDT_Text control.
    '''</summary>
    Protected WithEvents StartDT_Text As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''StartCalendarImageBtn control.
    '''</summary>
    Protected WithEvents StartCalendarImageBtn As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''StartCalendar control.
    '''</summary>
    Protected WithEvents StartCalendar As Global.System.Web.UI.WebControls.Calendar

    '''<summary>
    '''StartTime_DropDownList control.
    '''</summary>
    Protected WithEvents StartTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''Label6 control.
    '''</summary>
    Protected WithEvents Label6 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''StartNodeID_DropDownList control.
    '''</summary>
    Protected WithEvents StartNodeID_DropDownList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''AddNode_Button control.
    '''</summary>
    Protected WithEvents AddNode_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Update_Button control.
    '''</summary>
    Protected WithEvents Update_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Label5 control.
    '''</summary>
    Protected WithEvents Label5 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''EndDT_Text control.
    '''</summary>
    Protected WithEvents EndDT_Text As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''EndCalendarImageBtn control.
    '''</summary>
    Protected WithEvents EndCalendarImageBtn As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''EndCalendar control.
    '''</summary>
    Protected WithEvents EndCalendar As Global.System.Web.UI.WebControls.Calendar

    '''<summary>
    '''EndTime_DropDownList control.
    '''</summary>
    Protected WithEvents EndTime_DropDownList As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''AllNodes_CheckBox control.
    '''</summary>
    Protected WithEvents AllNodes_CheckBox As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''SelectedNodeID_TextBox control.
    '''</summary>
    Protected WithEvents SelectedNodeID_TextBox As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''FilteredTextBoxExtender1 control.
    '''</summary>
    Protected WithEvents FilteredTextBoxExtender1 As Global.AjaxControlToolkit.FilteredTextBoxExtender

    '''<summary>
    '''Export_Button control.
    '''</summary>
    Protected WithEvents Export_Button As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''Label7 control.
    '''</summary>
    Protected WithEvents Label7 As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''Menu1 control.
    '''</summary>
    Protected WithEvents Menu1 As Global.System.Web.UI.WebControls.Menu

    '''<summary>
    '''Panel1 control.
    '''</summary>
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''GridPager1 control.
    '''</summary>
    Protected WithEvents GridPager1 As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridPager

    '''<summary>
    '''GridGroupingControl_TALVITRATable control.
    '''</summary>
    Protected WithEvents GridGroupingControl_TALVITRATable As Global.Syncfusion.Web.UI.WebControls.Grid.Grouping.GridGroupingControl

    '''<summary>
    '''ErrorDisplay_Label control.
    '''</summary>
    Protected WithEvents ErrorDisplay_Label As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''UpdatePanel1 control.
    '''</summary>
    Protected WithEvents UpdatePanel1 As Global.System.Web.UI.UpdatePanel
End Class
