<%@ Page Language="C#" AutoEventWireup="false" Inherits="NodeConfig" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <syncfusion:WaitingPopup ID="WaitingPopup2" runat="server" />
    <asp:Label ID="Version_Label" runat="server" /><br />
    <asp:Label ID="Label1" runat="server" Text="NodeID" /> <asp:TextBox ID="NodeIDTextBox" runat="server" />
    <ajaxToolkit:FilteredTextBoxExtender ID="FilteredTextBoxExtender4" runat="server" TargetControlID="NodeIDTextBox" />
    <asp:Button ID="AddButton" runat="server" Text="Add" />
    <asp:Button ID="Delete_Button" runat="server" Text="Delete" />
    <asp:Button ID="Button1" runat="server" Text="Log" /><br />
    <asp:Label ID="Label2" runat="server" Text="Configuration file" />
    <asp:Button ID="FileExport_Button" runat="server" Text="Export" />
    <asp:FileUpload ID="FileUpload1" runat="server" />
    <asp:Button ID="FileImport_Button" runat="server" Text="Import" /><br />
    <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
    <asp:Panel ID="Panel1" runat="server" />
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
    <syncfusion:GridGroupingControl ID="GridGroupingControl_Nodeconfig" runat="server" />
    <asp:UpdatePanel ID="UpdatePanel3" runat="server"><ContentTemplate></ContentTemplate></asp:UpdatePanel>
</asp:Content>
