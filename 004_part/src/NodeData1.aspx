<%@ Page Language="C#" AutoEventWireup="false" Inherits="NodeData1" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:Label ID="Label1" runat="server" />
    <asp:Label ID="Label2" runat="server" />
    <asp:TextBox ID="StartNodeID_TextBox" runat="server" />
    <asp:Label ID="Label3" runat="server" />
    <asp:TextBox ID="EndNodeID_TextBox" runat="server" />
    <asp:Button ID="Button1" runat="server" Text="Show" /><br />
    <asp:Label ID="Label4" runat="server" />
    <asp:Label ID="Label5" runat="server" />
    <asp:TextBox ID="StartDT_TextBox" runat="server" />
    <asp:TextBox ID="EndDT_TextBox" runat="server" />
    <asp:Button ID="Export_Button" runat="server" Text="Export" /><br />
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AllowPaging="true" PageSize="50" /><br />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel><br />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" SelectCommand="SELECT NodeID, Timestamp, Reading, Units, Description FROM Readings_EngValue WHERE NodeID BETWEEN @StartNodeID AND @EndNodeID AND Timestamp BETWEEN @StartDT AND @EndDT ORDER BY NodeID, Timestamp DESC"><SelectParameters><asp:ControlParameter Name="StartDT" ControlID="StartDT_TextBox" PropertyName="Text" Type="DateTime" /><asp:ControlParameter Name="EndDT" ControlID="EndDT_TextBox" PropertyName="Text" Type="DateTime" /><asp:ControlParameter Name="StartNodeID" ControlID="StartNodeID_TextBox" PropertyName="Text" Type="Int32" /><asp:ControlParameter Name="EndNodeID" ControlID="EndNodeID_TextBox" PropertyName="Text" Type="Int32" /></SelectParameters></asp:SqlDataSource><br />
</asp:Content>
