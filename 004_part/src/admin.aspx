<%@ Page Language="C#" AutoEventWireup="false" Inherits="admin" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" /><br />
    <ajaxToolkit:TabContainer ID="Tabs" runat="server">
        <ajaxToolkit:TabPanel ID="TabPanel1" runat="server" HeaderText="Device types"><ContentTemplate>
            <asp:Panel ID="Panel3" runat="server">
                <asp:Label ID="Label13" runat="server" Text="Device types" />
                <asp:CheckBoxList ID="DeviceType_CheckBoxList" runat="server">
                    <asp:ListItem>TALVITRA/WTR</asp:ListItem><asp:ListItem>WFM</asp:ListItem><asp:ListItem>WSTM</asp:ListItem><asp:ListItem>WBM</asp:ListItem><asp:ListItem>WBC</asp:ListItem>
                </asp:CheckBoxList>
                <asp:Button ID="Update_Button" runat="server" Text="Update" />
            </asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel2" runat="server" HeaderText="Delete data"><ContentTemplate>
            <asp:Panel ID="Panel1" runat="server">
                <asp:Label ID="Label15" runat="server" Text="Start" /> <asp:TextBox ID="StartDT_TextBox" runat="server" />
                <asp:Label ID="Label4" runat="server" Text="End" /> <asp:TextBox ID="EndDT_TextBox" runat="server" />
                <asp:Button ID="Delete_Button" runat="server" Text="Delete" />
            </asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel3" runat="server" HeaderText="Log files"><ContentTemplate>
            <asp:Panel ID="Panel2" runat="server">
                <asp:ListBox ID="ListBox1" runat="server" Rows="8" />
                <asp:Button ID="Button7" runat="server" Text="Show" /><br />
                <asp:Label ID="Label6" runat="server" />
                <asp:HyperLink ID="HyperLink1" runat="server" NavigateUrl="~/LogData.aspx" Text="Trace log" /><br />
                <asp:TextBox ID="TextBox1" runat="server" TextMode="MultiLine" Rows="20" Columns="120" />
            </asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_TALVITRA" runat="server" HeaderText="TALVITRA/WTR"><ContentTemplate>
            <asp:Panel ID="Panel4" runat="server"><asp:Button ID="Button2" runat="server" Text="Button2" /> <asp:Button ID="Button4" runat="server" Text="Button4" /> <asp:Button ID="Button6" runat="server" Text="Button6" /></asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_WSTM" runat="server" HeaderText="WSTM"><ContentTemplate>
            <asp:Panel ID="Panel5" runat="server"><asp:Button ID="Button1" runat="server" Text="Button1" /> <asp:Button ID="Button8" runat="server" Text="Button8" /> <asp:Button ID="Button9" runat="server" Text="Button9" /></asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_WFM" runat="server" HeaderText="WFM"><ContentTemplate>
            <asp:Panel ID="Panel6" runat="server"><asp:Button ID="Button5" runat="server" Text="Button5" /> <asp:Button ID="Button10" runat="server" Text="Button10" /> <asp:Button ID="Button11" runat="server" Text="Button11" /></asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_WBM" runat="server" HeaderText="WBM"><ContentTemplate>
            <asp:Panel ID="Panel7" runat="server"><asp:Button ID="Button3" runat="server" Text="Button3" /> <asp:Button ID="Button12" runat="server" Text="Button12" /> <asp:Button ID="Button13" runat="server" Text="Button13" /></asp:Panel>
        </ContentTemplate></ajaxToolkit:TabPanel>
    </ajaxToolkit:TabContainer>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>" />
</asp:Content>
