<%@ Page Language="C#" AutoEventWireup="false" Inherits="SiteSettings" MasterPageFile="~/Site.master" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <ajaxToolkit:TabContainer ID="Tabs" runat="server">
        <ajaxToolkit:TabPanel ID="TabPanel_Detail" runat="server" HeaderText="Site">
            <ContentTemplate>
                <asp:Label ID="Label8" runat="server" Text="Site Name" /> <asp:TextBox ID="SiteName_TextBox" runat="server" />
                <asp:Label ID="SiteID_Label" runat="server" /><br />
                <asp:CheckBox ID="chLocalSMTPServer" runat="server" Text="SMTP server" AutoPostBack="true" /><br />
                <asp:Label ID="Label7" runat="server" Text="SMTP Server" /> <asp:TextBox ID="SMTPServer_TextBox" runat="server" />
                <asp:Label ID="Label9" runat="server" Text="SMTP Port" /> <asp:TextBox ID="SMTPPort_TextBox" runat="server" /><br />
                <asp:Label ID="Label10" runat="server" Text="User ID" /> <asp:TextBox ID="UserID_TextBox" runat="server" />
                <asp:Label ID="Label12" runat="server" Text="Domain" /> <asp:TextBox ID="Domain_TextBox" runat="server" />
                <asp:Label ID="Label11" runat="server" Text="Password" /> <asp:TextBox ID="Password_TextBox" runat="server" /><br />
                <asp:Label ID="Label2" runat="server" Text="Proxy Server" /> <asp:TextBox ID="ProxyServer_TextBox" runat="server" />
                <asp:Button ID="Update_Button" runat="server" Text="Update" />
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_Alarm" runat="server" HeaderText="E-mail">
            <ContentTemplate>
                <asp:Panel ID="Panel3" runat="server">
                    <asp:Label ID="Label16" runat="server" Text="Name" /> <asp:TextBox ID="Name_TextBox" runat="server" />
                    <asp:Label ID="Label1" runat="server" Text="E-mail" /> <asp:TextBox ID="Email_TextBox" runat="server" />
                    <asp:Button ID="AddButton" runat="server" Text="Add/Update" /> <asp:Button ID="Delete_Button" runat="server" Text="Delete" />
                    <syncfusion:GridPager ID="GridPager1" runat="server" />
                    <syncfusion:GridGroupingControl ID="GridGroupingControl_SiteSettings" runat="server" OnRowUpdating="RowEditUpdate" />
                </asp:Panel>
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_WSTM" runat="server" HeaderText="WSTM">
            <ContentTemplate>
                <asp:Panel ID="Panel5" runat="server">
                    <asp:CheckBoxList ID="WSTMReadings_CheckBoxList" runat="server">
                        <asp:ListItem>Time Stamp</asp:ListItem><asp:ListItem>ID</asp:ListItem><asp:ListItem>Name</asp:ListItem>
                        <asp:ListItem>Location</asp:ListItem><asp:ListItem>Condition</asp:ListItem><asp:ListItem>Inlet Temp</asp:ListItem>
                        <asp:ListItem>Outlet Temp</asp:ListItem><asp:ListItem>Delta Temp</asp:ListItem><asp:ListItem>Cold Junction Temp</asp:ListItem>
                        <asp:ListItem>Application</asp:ListItem><asp:ListItem>Pressure</asp:ListItem><asp:ListItem>Manufacturer</asp:ListItem>
                        <asp:ListItem>Model</asp:ListItem><asp:ListItem>Size</asp:ListItem><asp:ListItem>Type</asp:ListItem>
                        <asp:ListItem>Battery</asp:ListItem><asp:ListItem>RSSI</asp:ListItem>
                    </asp:CheckBoxList>
                </asp:Panel>
                <asp:Panel ID="Panel7" runat="server">
                    <asp:Label ID="Label3" runat="server" Text="Cost of steam" /> <asp:TextBox ID="WSTMCostOfSteam_TextBox" runat="server" />
                    <asp:DropDownList ID="CostOfSteamUnit_DropDownList" runat="server"><asp:ListItem>lbs</asp:ListItem><asp:ListItem>Kg</asp:ListItem></asp:DropDownList>
                    <asp:Button ID="UpdateWSTMReadings_Button" runat="server" Text="Update" />
                </asp:Panel>
                <asp:Panel ID="Panel6" runat="server">
                    <asp:Label ID="Label14" runat="server" Text="Category" />
                    <asp:DropDownList ID="WSTMCatType_DropDownList" runat="server" AutoPostBack="true">
                        <asp:ListItem Value="1">Application</asp:ListItem><asp:ListItem Value="2">Type</asp:ListItem><asp:ListItem Value="3">Manufacturer</asp:ListItem>
                        <asp:ListItem Value="4">Size</asp:ListItem><asp:ListItem Value="5">Pressure Unit</asp:ListItem>
                    </asp:DropDownList>
                    <asp:Label ID="Label15" runat="server" Text="Name" /> <asp:TextBox ID="WSTMCategoryName_TextBox" runat="server" />
                    <asp:DropDownList ID="WSTMCatUnit_DropDownList" runat="server"><asp:ListItem>''</asp:ListItem><asp:ListItem>mm</asp:ListItem></asp:DropDownList>
                    <asp:Button ID="WSTMAdd_Button" runat="server" Text="Add" /> <asp:Button ID="WSTMRemove_Button" runat="server" Text="Remove" /><br />
                    <asp:Label ID="Label17" runat="server" Text="Categories" /> <asp:ListBox ID="WSTMCatName_ListBox" runat="server" Rows="8" />
                </asp:Panel>
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
        <ajaxToolkit:TabPanel ID="TabPanel_Archive" runat="server" HeaderText="Archive">
            <ContentTemplate>
                <asp:Menu ID="Menu_ARCH" runat="server" Orientation="Horizontal"><Items><asp:MenuItem Text="Graph History" /><asp:MenuItem Text="Table History" /></Items></asp:Menu>
                <asp:Label ID="Archive_Label" runat="server" />
            </ContentTemplate>
        </ajaxToolkit:TabPanel>
    </ajaxToolkit:TabContainer>
    <asp:Button ID="Button1" runat="server" Text="Log" />
    <asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
    <asp:Label ID="Info_Label" runat="server" />
</asp:Content>
