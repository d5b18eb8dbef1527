<%@ Page Language="C#" AutoEventWireup="false" Inherits="UPS_Current_Reading" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:Button ID="Button1" runat="server" Text="Alarm Status" />
    <asp:Button ID="Export_Button" runat="server" Text="Export" /><br />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT NodeID, Description, Timestamp, Reading, Units, [above ucl] AS Above_UCL, [below lcl] AS Below_LCL FROM LastReadings WHERE DeviceDetail = 'WBC' ORDER BY NodeID" />
    <syncfusion:GridGroupingControl ID="GridGroupingControl_WBC" runat="server" DataSourceID="SqlDataSource1" />
    <asp:UpdatePanel ID="UpdatePanel11" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
</asp:Content>
