<%@ Page Language="C#" AutoEventWireup="false" Inherits="AlarmReset" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:Button ID="Button1" runat="server" Text="Reset All" /><br />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT NodeID, Description, Units, SMSAlarm, LCL, UCL, LCL_Tripped, UCL_Tripped, BATT_Tripped, Excursion_Limit, COALESCE(NodeDetail, '') AS NodeDetail, DeviceDetail FROM NodeSettings WHERE DeviceDetail IN ('TALVITRA', 'WTR') ORDER BY NodeID" />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" DataKeyNames="NodeID,NodeDetail,Units" OnRowDataBound="OnRowDataBound"><Columns><asp:ButtonField CommandName="Reset" Text="Reset" /></Columns></asp:GridView>
</asp:Content>
