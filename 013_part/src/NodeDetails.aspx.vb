Imports WSTM_Data
Imports Utilities
Imports Syncfusion.Windows.Forms.Diagram
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class NodeDetails
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Each of these fields is bound by ASP.NET to the server control in the page markup with the
    ''' same ID. Renaming a field without renaming the control ID leaves the field Nothing at run
    ''' time. WithEvents lets a method subscribe to that control's events with a Handles clause.
    ''' </summary>
    Protected WithEvents ScriptManager1 As Global.System.Web.UI.ScriptManager
    ''' <summary>
    ''' A Button submits the form by default, so a click posts back every input inside form1.
    ''' ASP.NET loads those posted values into the other fields before it raises Click on the
    ''' server. A Click handler that reads the text boxes therefore sees the user's edits, not the
    ''' values set when the page was first built.
    ''' </summary>
    Protected WithEvents Update_Button As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' A Button has CausesValidation True by default, so any validator on the page must pass before
    ''' Click runs. A close or refresh action that should ignore half-finished input needs
    ''' CausesValidation turned off in the markup.
    ''' </summary>
    Protected WithEvents Close_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Refresh_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents AvailableNodeList_Label As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' SelectedValue comes back on postback only if the item list survives between requests, either
    ''' through view state or by being rebuilt before the value is read. With event validation on,
    ''' ASP.NET rejects a request that posts a value that was not among the rendered items.
    ''' </summary>
    Protected WithEvents MissingNodes_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents AddDiscoverNode_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A FilteredTextBoxExtender only restricts typing in the browser. The posted text can still
    ''' hold any characters, so server code reading a filtered box must not assume the filter held.
    ''' This applies to every extender declared below.
    ''' </summary>
    Protected WithEvents FilteredTextBoxExtender2 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label8 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' AjaxControlToolkit extenders need a ScriptManager on the page to emit their scripts, so
    ''' ScriptManager1 must stay in the markup for any of these extenders to work.
    ''' </summary>
    Protected WithEvents FilteredTextBoxExtender1 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender21 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents FilteredTextBoxExtender20 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The Checked value is read from the posted form. Radio buttons that share a GroupName are
    ''' exclusive in the browser, but a lone RadioButton that has been checked cannot be cleared by
    ''' the user.
    ''' </summary>
    Protected WithEvents Unit_RadioButton As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents FilteredTextBoxExtender25 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents FilteredTextBoxExtender19 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents FilteredTextBoxExtender26 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label18 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender4 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label27 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender3 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    ''' <summary>
    ''' A Label renders as a span and is not an input, so nothing the user does changes it. Text
    ''' assigned in code survives a postback only through view state and is lost if view state is
    ''' disabled for the label.
    ''' </summary>
    Protected WithEvents lbl_GWIP As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lbl_DEVEUI As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAlarmExcursion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblHumidExcursion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender6 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents lblTempExcursion As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender22 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents Label19 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMinAlarm As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender5 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents lblMaxAlarm As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender7 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    Protected WithEvents lbl_Second_MinAlarm As Global.System.Web.UI.WebControls.Label
    Protected WithEvents FilteredTextBoxExtender23 As Global.AjaxControlToolkit.FilteredTextBoxExtender
    ''' <summary>
    ''' After postback, Text is always a String that may be empty or hold any characters. Numeric
    ''' boxes such as this one and the current and desired value boxes below need a TryParse-style
    ''' check before use. Parsing is also culture dependent: under en-US, Double.Parse("12,5")
    ''' returns 125, because the comma is read as a group separator.
    ''' </summary>
    Protected WithEvents OutletCalConst_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label52 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents InletCurrentVal_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label53 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents OutletCurrentVal_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label54 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents InletDesiredVal_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label55 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents OutletDesiredVal_TextBox As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' When a Panel's Visible is False, neither the panel nor any control inside it is rendered.
    ''' Those inner inputs are then not posted and keep their earlier server-side values, so code
    ''' that saves them should check the panel's visibility first.
    ''' </summary>
    Protected WithEvents OnePointCal_Panel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents WSTMName_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label30 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label29 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' A DropDownList that has items always reports some item as selected, falling back to index 0,
    ''' and SelectedIndex is -1 only when the list is empty. An empty list is the case to guard
    ''' against before reading SelectedItem, which is Nothing then.
    ''' </summary>
    Protected WithEvents WSTMType_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label31 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label32 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMManufacturer_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label33 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMSize_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents WSTMApplication_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label34 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label35 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label21 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The number and its unit come from two separate controls. A stored value is only meaningful
    ''' when paired with the unit selected in WSTMPressureUnit_DropDownList on the same postback.
    ''' </summary>
    Protected WithEvents WSTMPressure_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents WSTMPressureUnit_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents WSTMLocation_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents WSTMModelNumber_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label59 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents TrapInfo_Panel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label58 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label36 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMProfileName_TextBox As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Browsers leave unchecked boxes out of the posted form, so ASP.NET sets Checked to False when
    ''' the field is absent. A box that is disabled only in the browser therefore reads as unchecked
    ''' after postback, whatever it showed.
    ''' </summary>
    Protected WithEvents WSTMEnableAlarm_CheckBox1 As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents Label49 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMAlarmProfileEdit_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents WSTMAlarmProfileNew_Button As Global.System.Web.UI.WebControls.Button
    ''' <summary>
    ''' An Image only renders an img tag from ImageUrl. A URL that starts with ~ is resolved against
    ''' the application root.
    ''' </summary>
    Protected WithEvents Image1 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label37 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label38 As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The limit boxes for inlet and outlet are independent inputs. Nothing in these declarations
    ''' relates one threshold to another, so any ordering between them has to be checked where the
    ''' values are read.
    ''' </summary>
    Protected WithEvents WSTMInletMinGoodTemp_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Image2 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label39 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label40 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMInletMaxOOSTemp_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label41 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image3 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label56 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents InletTempLimits_Panel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Label42 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMOutletMaxLeakingTemp_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label43 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image8 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label44 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMOutletMaxGoodTemp_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Label45 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents WSTMOutletMaxOOSTemp_TextBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents Image5 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label46 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image6 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label47 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label48 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Image7 As Global.System.Web.UI.WebControls.Image
    Protected WithEvents Label57 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents OutletTempLimits_Panel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents TrapAlarmProfile_Panel As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Panel7 As Global.System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' ASP.NET allows one server-side form per page. Every control above that posts back, including
    ''' ScriptManager1, must sit inside this form for its values and events to reach the server.
    ''' </summary>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm



End Class
