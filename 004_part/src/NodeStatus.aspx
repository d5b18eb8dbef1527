<%@ Page Language="C#" AutoEventWireup="false" Inherits="NodeStatus_freezer" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:GridView ID="GridView1" runat="server" DataSourceID="TALVITRAData" /><br />
    <asp:SqlDataSource ID="TALVITRAData" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT n.NodeID, n.Description, s.Timestamp AS TimeStamp, s.BatteryStatus, s.Health1 FROM NodeSettings n LEFT JOIN NodeStatus s ON s.NodeID = n.NodeID AND s.Timestamp = (SELECT MAX(Timestamp) FROM NodeStatus WHERE NodeID = n.NodeID) ORDER BY n.NodeID"></asp:SqlDataSource><br />
</asp:Content>
