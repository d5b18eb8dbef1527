<%@ Page Language="C#" AutoEventWireup="false" Inherits="Default_TALVITRA" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
    <asp:Button ID="Button1" runat="server" Text="Alarm Status" />
    <asp:Button ID="Export_Button" runat="server" Text="Export" /><br />
    <asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT Description, NodeID, Timestamp, Reading, Units, BatteryStatus, [above ucl] AS Above_UCL, [below lcl] AS Below_LCL, UCL, LCL, Errors, Error_val, CASE WHEN Timestamp IS NULL THEN 'Null Timestamp' ELSE '' END AS Status, COALESCE(NodeDetail, '') AS NodeDetail FROM LastReadings WHERE DeviceDetail IN ('TALVITRA', 'WTR') ORDER BY NodeID" />
    <syncfusion:GridGroupingControl ID="GridGroupingControl_TALVITRA" runat="server" DataSourceID="wgrdata" />
    <asp:UpdatePanel ID="UpdatePanel10" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
</asp:Content>
