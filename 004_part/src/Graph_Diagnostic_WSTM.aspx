<%@ Page Language="C#" AutoEventWireup="false" Inherits="Graph_Diagnostic_WSTM" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" /><br />
    <asp:CheckBox ID="AutoScale_CheckBox" runat="server" AutoPostBack="true" Text="AutoScale" Checked="true" />
    <asp:Label ID="Label6" runat="server" />
    <asp:TextBox ID="Min_TextBox" runat="server" />
    <asp:Label ID="Label3" runat="server" />
    <asp:TextBox ID="Max_TextBox" runat="server" />
    <asp:CheckBox ID="YAXISZOOM_CheckBox" runat="server" AutoPostBack="true" Text="YAXISZOOM" />
    <asp:CheckBox ID="Tooltip_CheckBox" runat="server" AutoPostBack="true" Text="Tooltip" />
    <asp:CheckBox ID="Log_CheckBox" runat="server" Text="Log" />
    <asp:CheckBox ID="Legend_CheckBox" runat="server" Text="Legend" Checked="true" />
    <asp:Button ID="ResetZoom_Button" runat="server" Text="ResetZoom" /><br />
    <asp:Label ID="Label4" runat="server" />
    <asp:TextBox ID="StartDT_Text" runat="server" AutoPostBack="true" />
    <asp:ImageButton ID="StartCalendarImageBtn" runat="server" OnClick="StartCalendarImageBtn_Click" AlternateText="[...]" />
    <asp:Calendar ID="StartCalendar" runat="server" /><br />
    <asp:DropDownList ID="StartTime_DropDownList" runat="server"><asp:ListItem>0:00</asp:ListItem><asp:ListItem>1:00</asp:ListItem><asp:ListItem>2:00</asp:ListItem><asp:ListItem>3:00</asp:ListItem><asp:ListItem>4:00</asp:ListItem><asp:ListItem>5:00</asp:ListItem><asp:ListItem>6:00</asp:ListItem><asp:ListItem>7:00</asp:ListItem><asp:ListItem>8:00</asp:ListItem><asp:ListItem>9:00</asp:ListItem><asp:ListItem>10:00</asp:ListItem><asp:ListItem>11:00</asp:ListItem><asp:ListItem>12:00</asp:ListItem><asp:ListItem>13:00</asp:ListItem><asp:ListItem>14:00</asp:ListItem><asp:ListItem>15:00</asp:ListItem><asp:ListItem>16:00</asp:ListItem><asp:ListItem>17:00</asp:ListItem><asp:ListItem>18:00</asp:ListItem><asp:ListItem>19:00</asp:ListItem><asp:ListItem>20:00</asp:ListItem><asp:ListItem>21:00</asp:ListItem><asp:ListItem>22:00</asp:ListItem><asp:ListItem>23:00</asp:ListItem></asp:DropDownList>
    <asp:Label ID="Label1" runat="server" />
    <asp:DropDownList ID="StartNodeID_DropDownList" runat="server" AutoPostBack="true"></asp:DropDownList>
    <asp:Button ID="Add_Button" runat="server" Text="Add" /><br />
    <asp:Label ID="Label5" runat="server" />
    <asp:TextBox ID="EndDT_Text" runat="server" />
    <asp:ImageButton ID="EndCalendarImageBtn" runat="server" OnClick="EndCalendarImageBtn_Click" AlternateText="[...]" />
    <asp:Calendar ID="EndCalendar" runat="server" /><br />
    <asp:DropDownList ID="EndTime_DropDownList" runat="server"><asp:ListItem>0:00</asp:ListItem><asp:ListItem>1:00</asp:ListItem><asp:ListItem>2:00</asp:ListItem><asp:ListItem>3:00</asp:ListItem><asp:ListItem>4:00</asp:ListItem><asp:ListItem>5:00</asp:ListItem><asp:ListItem>6:00</asp:ListItem><asp:ListItem>7:00</asp:ListItem><asp:ListItem>8:00</asp:ListItem><asp:ListItem>9:00</asp:ListItem><asp:ListItem>10:00</asp:ListItem><asp:ListItem>11:00</asp:ListItem><asp:ListItem>12:00</asp:ListItem><asp:ListItem>13:00</asp:ListItem><asp:ListItem>14:00</asp:ListItem><asp:ListItem>15:00</asp:ListItem><asp:ListItem>16:00</asp:ListItem><asp:ListItem>17:00</asp:ListItem><asp:ListItem>18:00</asp:ListItem><asp:ListItem>19:00</asp:ListItem><asp:ListItem>20:00</asp:ListItem><asp:ListItem>21:00</asp:ListItem><asp:ListItem>22:00</asp:ListItem><asp:ListItem>23:00</asp:ListItem></asp:DropDownList>
    <asp:CheckBox ID="AllNodes_CheckBox" runat="server" AutoPostBack="true" Text="AllNodes" />
    <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" />
    <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" /><br />
    <asp:Button ID="AddNode_Button" runat="server" Text="AddNode" /><br />
    <asp:Button ID="Remove_Button" runat="server" Text="Remove" /><br />
    <asp:Label ID="Label7" runat="server" />
    <asp:Menu ID="Menu1" runat="server" Orientation="Horizontal"><Items><asp:MenuItem Text="1" /><asp:MenuItem Text="7" /><asp:MenuItem Text="30" /><asp:MenuItem Text="90" /><asp:MenuItem Text="180" /><asp:MenuItem Text="365" /></Items></asp:Menu><br />
    <asp:Button ID="Button1" runat="server" Text="Button1" /><br />
    <asp:Panel ID="Panel1" runat="server" /><br />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" /><br />
    <syncfusion:ChartWebControl ID="Chart1" runat="server" Width="1000" Height="560" /><br />
    <asp:Label ID="ErrorDisplay_Label" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel><br />
</asp:Content>
