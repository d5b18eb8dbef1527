<%@ Page Language="C#" AutoEventWireup="false" Inherits="NodeStatusPage" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <syncfusion:WaitingPopup ID="WaitingPopup1" runat="server" />
    <asp:SqlDataSource ID="NodeStatus" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT n.NodeID, n.Description, s.Timestamp, s.BatteryStatus, s.Health1 AS Temperature, s.Error1, s.Error2, s.Error3, COALESCE(n.NodeDetail, '') AS NodeDetail FROM NodeSettings n JOIN NodeStatus s ON s.NodeID = n.NodeID WHERE s.Timestamp = (SELECT MAX(x.Timestamp) FROM NodeStatus x WHERE x.NodeID = n.NodeID) ORDER BY n.NodeID" />
    <syncfusion:GridGroupingControl ID="GridGroupingControl_Status" runat="server" DataSourceID="NodeStatus" />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
</asp:Content>
