<%@ Page Language="C#" MasterPageFile="~/Site.master" AutoEventWireup="false" Inherits="MobileTest" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <ajaxToolkit:TabContainer ID="Tabs" runat="server" ActiveTabIndex="0">
        <ajaxToolkit:TabPanel ID="TabPanel1" runat="server" HeaderText="Site">
            <ContentTemplate>
                <asp:Label ID="Label8" runat="server" Text="Site Name" /> <asp:TextBox ID="SiteName_TextBox" runat="server" />
                <asp:Label ID="SiteID_Label" runat="server" /><br />
                <asp:CheckBox ID="chLocalSMTPServer" runat="server" Text="Local SMTP server" />
                <asp:Button ID="Update_Button" runat="server" Text="Update" /><br />
                <asp:Label ID="Label7" runat="server" Text="SMTP Server" /> <asp:TextBox ID="SMTPServer_TextBox" runat="server" />
                <asp:Label ID="Label9" runat="server" Text="SMTP Port" /> <asp:TextBox ID="SMTPPort_TextBox" runat="server" /><br />
                <asp:Label ID="Label10" runat="server" Text="User ID" /> <asp:TextBox ID="UserID_TextBox" runat="server" />
                <asp:Label ID="Label12" runat="server" Text="Domain" /> <asp:TextBox ID="Domain_TextBox" runat="server" />
                <asp:Label ID="Label11" runat="server" Text="Password" /> <asp:TextBox ID="Password_TextBox" runat="server" TextMode="Password" />
                <asp:Label ID="Label2" runat="server" Text="Proxy Server" /> <asp:TextBox ID="ProxyServer_TextBox" runat="server" />
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel5" runat="server" HeaderText="WSTM">
            <ContentTemplate>
                <asp:Panel ID="Panel5" runat="server">
                    <asp:Button ID="UpdateWSTMReadings_Button" runat="server" Text="Update" />
                    <asp:CheckBoxList ID="WSTMReadings_CheckBoxList" runat="server" />
                </asp:Panel>
                <asp:Panel ID="Panel6" runat="server">
                    <asp:Label ID="Label14" runat="server" Text="Category" /> <asp:DropDownList ID="WSTMCatType_DropDownList" runat="server" />
                    <asp:Label ID="Label15" runat="server" Text="Name" /> <asp:TextBox ID="WSTMCategoryName_TextBox" runat="server" />
                    <asp:DropDownList ID="WSTMCatUnit_DropDownList" runat="server" />
                    <asp:Button ID="WSTMAdd_Button" runat="server" Text="Add" /> <asp:Button ID="WSTMRemove_Button" runat="server" Text="Remove" />
                    <asp:ListBox ID="WSTMCatName_ListBox" runat="server" /> <asp:Label ID="Label17" runat="server" />
                </asp:Panel>
                <asp:Panel ID="Panel7" runat="server">
                    <asp:Label ID="Label3" runat="server" Text="Cost of steam" /> <asp:TextBox ID="WSTMCostOfSteam_TextBox" runat="server" />
                    <asp:DropDownList ID="CostOfSteamUnit_DropDownList" runat="server" />
                </asp:Panel>
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel3" runat="server" HeaderText="E-mail">
            <ContentTemplate>
                <asp:Panel ID="Panel4" runat="server">
                    <asp:Label ID="Label16" runat="server" Text="Name" /> <asp:TextBox ID="Name_TextBox" runat="server" />
                    <asp:Label ID="Label1" runat="server" Text="E-mail" /> <asp:TextBox ID="Email_TextBox" runat="server" />
                    <asp:Button ID="AddButton" runat="server" Text="Add" /> <asp:Button ID="Delete_Button" runat="server" Text="Delete" />
                    <syncfusion:GridPager ID="GridPager1" runat="server" />
                    <syncfusion:GridGroupingControl ID="GridGroupingControl_SiteSettings" runat="server" />
                </asp:Panel>
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel4" runat="server" HeaderText="Archive">
            <ContentTemplate>
                <syncfusion:Menu ID="Menu_ARCH" runat="server" />
                <asp:Label ID="Archive_Label" runat="server" />
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="PanelEmail" runat="server" HeaderText="Text">
            <ContentTemplate>
                <asp:TextBox ID="TextBox1" runat="server" /> <asp:Button ID="Button2" runat="server" Text="OK" />
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="Panel_Calendar" runat="server" HeaderText="Calendar">
            <ContentTemplate>
                <asp:TextBox ID="TextBox2" runat="server" /> <ajaxToolkit:CalendarExtender ID="CalendarExtender1" runat="server" TargetControlID="TextBox2" />
                <asp:TextBox ID="TextBox3" runat="server" /> <ajaxToolkit:CalendarExtender ID="CalendarExtender2" runat="server" TargetControlID="TextBox3" />
                <asp:TextBox ID="TextBox4" runat="server" /> <asp:ImageButton ID="ImageButton1" runat="server" AlternateText="Calendar" />
                <ajaxToolkit:CalendarExtender ID="CalendarExtender3" runat="server" TargetControlID="TextBox4" />
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="Panel_Profile" runat="server" HeaderText="Profile">
            <ContentTemplate>
                <asp:UpdatePanel ID="updatePanel2" runat="server">
                    <ContentTemplate>
                        <asp:TextBox ID="TextBox5" runat="server" /> <asp:TextBox ID="TextBox6" runat="server" />
                        <asp:Button ID="Button4" runat="server" Text="Save" OnClick="SaveProfile" />
                    </ContentTemplate>
                </asp:UpdatePanel>
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_Control" runat="server" HeaderText="Control" />
    </ajaxToolkit:TabContainer>
    <asp:CheckBox ID="showComponents" runat="server" Text="Show components" />
    <asp:Label ID="CurrentTab" runat="server" /> <asp:Label ID="Messages" runat="server" />
</asp:Content>
