<%@ Page Language="C#" AutoEventWireup="false" Inherits="AlarmReset_UPS" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:Button ID="Button1" runat="server" Text="Reset all" /><br />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT [NodeID], [Description], [SMSAlarm], [LCL_Tripped], [UCL_Tripped], [BATT_Tripped], [Excursion_Limit], [DeviceID], [LCL], [UCL] FROM [NodeSettings] WHERE DeviceType = 'UPS'"></asp:SqlDataSource><br />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="NodeID"><Columns><asp:ButtonField CommandName="Reset" Text="Reset" /></Columns></asp:GridView><br />
</asp:Content>
