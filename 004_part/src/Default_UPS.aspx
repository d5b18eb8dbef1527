<%@ Page Language="C#" AutoEventWireup="false" Inherits="Default_UPS" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <syncfusion:WaitingPopup ID="WaitingPopup2" runat="server" /><br />
    <asp:Label ID="SortDirection_Label" runat="server" />
    <asp:ListBox ID="Battery_ListBox" runat="server" SelectionMode="Multiple" />
    <asp:Label ID="Label1" runat="server" />
    <asp:Label ID="Label2" runat="server" />
    <asp:Label ID="Label3" runat="server" />
    <asp:DropDownList ID="UPS_DropDownList" runat="server"></asp:DropDownList>
    <asp:DropDownList ID="Bank_DropDownList" runat="server"></asp:DropDownList>
    <asp:Button ID="Filter_Button" runat="server" Text="Filter" /><br />
    <asp:Button ID="Button1" runat="server" Text="Alarm" /><br />
    <asp:Button ID="Export_Button" runat="server" Text="Export" /><br />
    <asp:Panel ID="Panel1" runat="server" /><br />
    <syncfusion:GridGroupingControl ID="GridGroupingControl_WBM" runat="server" /><br />
    <asp:UpdatePanel ID="UpdatePanel1" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel><br />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" /><br />
</asp:Content>
