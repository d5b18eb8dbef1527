<%@ Page Language="C#" AutoEventWireup="false" Inherits="AlarmHistory_UPS" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
    <asp:Button ID="Button1" runat="server" Text="Alarm Status" /><br />
    <asp:Label ID="Label1" runat="server" Text="UPS" /> <asp:DropDownList ID="UPS_DropDownList" runat="server" />
    <asp:Label ID="Label2" runat="server" Text="Bank" /> <asp:DropDownList ID="Bank_DropDownList" runat="server" />
    <asp:Label ID="Label3" runat="server" Text="Battery" /> <asp:ListBox ID="Battery_ListBox" runat="server" SelectionMode="Multiple" /><br />
    <asp:Label ID="Label6" runat="server" Text="Nodes" /> <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" />
    <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender1" runat="server" TargetControlID="SelectedNodeID_TextBox" /><br />
    <asp:Label ID="Label4" runat="server" Text="Start" /> <syncfusion:DropDownCalendarControl ID="StartDT_TextBox" runat="server" AutoPostBack="true" />
    <asp:DropDownList ID="StartTime_DropDownList" runat="server"><asp:ListItem>0:00</asp:ListItem><asp:ListItem>1:00</asp:ListItem><asp:ListItem>2:00</asp:ListItem><asp:ListItem>3:00</asp:ListItem><asp:ListItem>4:00</asp:ListItem><asp:ListItem>5:00</asp:ListItem><asp:ListItem>6:00</asp:ListItem><asp:ListItem>7:00</asp:ListItem><asp:ListItem>8:00</asp:ListItem><asp:ListItem>9:00</asp:ListItem><asp:ListItem>10:00</asp:ListItem><asp:ListItem>11:00</asp:ListItem><asp:ListItem>12:00</asp:ListItem><asp:ListItem>13:00</asp:ListItem><asp:ListItem>14:00</asp:ListItem><asp:ListItem>15:00</asp:ListItem><asp:ListItem>16:00</asp:ListItem><asp:ListItem>17:00</asp:ListItem><asp:ListItem>18:00</asp:ListItem><asp:ListItem>19:00</asp:ListItem><asp:ListItem>20:00</asp:ListItem><asp:ListItem>21:00</asp:ListItem><asp:ListItem>22:00</asp:ListItem><asp:ListItem>23:00</asp:ListItem></asp:DropDownList>
    <asp:Label ID="Label5" runat="server" Text="End" /> <syncfusion:DropDownCalendarControl ID="EndDT_TextBox" runat="server" />
    <asp:DropDownList ID="EndTime_DropDownList" runat="server"><asp:ListItem>0:00</asp:ListItem><asp:ListItem>1:00</asp:ListItem><asp:ListItem>2:00</asp:ListItem><asp:ListItem>3:00</asp:ListItem><asp:ListItem>4:00</asp:ListItem><asp:ListItem>5:00</asp:ListItem><asp:ListItem>6:00</asp:ListItem><asp:ListItem>7:00</asp:ListItem><asp:ListItem>8:00</asp:ListItem><asp:ListItem>9:00</asp:ListItem><asp:ListItem>10:00</asp:ListItem><asp:ListItem>11:00</asp:ListItem><asp:ListItem>12:00</asp:ListItem><asp:ListItem>13:00</asp:ListItem><asp:ListItem>14:00</asp:ListItem><asp:ListItem>15:00</asp:ListItem><asp:ListItem>16:00</asp:ListItem><asp:ListItem>17:00</asp:ListItem><asp:ListItem>18:00</asp:ListItem><asp:ListItem>19:00</asp:ListItem><asp:ListItem>20:00</asp:ListItem><asp:ListItem>21:00</asp:ListItem><asp:ListItem>22:00</asp:ListItem><asp:ListItem>23:00</asp:ListItem></asp:DropDownList>
    <asp:Button ID="Update_Button" runat="server" Text="Update" /><br />
    <asp:Label ID="Label7" runat="server" Text="Days" />
    <asp:Menu ID="Menu1" runat="server" Orientation="Horizontal"><Items><asp:MenuItem Text="1" /><asp:MenuItem Text="7" /><asp:MenuItem Text="30" /><asp:MenuItem Text="90" /><asp:MenuItem Text="180" /><asp:MenuItem Text="365" /></Items></asp:Menu>
    <asp:Button ID="Export_Button" runat="server" Text="Export" /><br />
    <asp:Panel ID="Panel1" runat="server" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
    <syncfusion:GridPager ID="GridPager1" runat="server" />
    <syncfusion:GridGroupingControl ID="GridGroupingControl_UPSAlarmHistory" runat="server" />
    <asp:Label ID="ErrorDisplay_Label" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
</asp:Content>
