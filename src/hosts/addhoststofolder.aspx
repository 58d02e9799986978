<%@ Page Inherits="hosts_addhoststofolder" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
    <title>Add Hosts to Folder</title>
    <asp:Literal ID="litHead" runat="server" />
</head>
<body>
<form id="form1" runat="server">
    <telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
    <telerik:RadAjaxManager ID="RadAjaxManager1" runat="server" />
    <telerik:RadCodeBlock ID="RadCodeBlock1" runat="server">
        <script>
            function HostAdded(hostID) { window.location = 'folder.aspx'; }
            function displayPopupMessage(message) { alert(message); }
        </script>
    </telerik:RadCodeBlock>
    <telerik:RadAjaxPanel ID="MainPanel" runat="server">
        <div id="outerPageContainer" runat="server">
            <h3>Add Hosts to Folder</h3>
            <p>Host Name <asp:TextBox ID="HostName" runat="server" />
                Host Type <telerik:RadComboBox ID="HostTypes" runat="server" AutoPostBack="true" />
                Site <telerik:RadComboBox ID="Sites" runat="server" /></p>
            <p>Operating Systems <telerik:RadComboBox ID="OperatingSystems" runat="server" CheckBoxes="true" /></p>
            <asp:CheckBoxList ID="AdditionalFilters" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Text="Virtual Machines" />
                <asp:ListItem Text="Internet Facing" />
                <asp:ListItem Text="Database Servers" />
            </asp:CheckBoxList>
            <p><asp:LinkButton ID="SearchButton" runat="server" CssClass="stLink" Text="Search" /></p>
            <div id="GridActions" runat="server">
                <telerik:RadComboBox ID="GridActionsComboBox" runat="server" AutoPostBack="true">
                    <Items>
                        <telerik:RadComboBoxItem Text="Grid Layout Actions..." Value="Grid Layout Actions..." />
                        <telerik:RadComboBoxItem Text="5 rows a page" Value="5" />
                        <telerik:RadComboBoxItem Text="10 rows a page" Value="10" />
                        <telerik:RadComboBoxItem Text="25 rows a page" Value="25" />
                        <telerik:RadComboBoxItem Text="All rows on one page" Value="0" />
                        <telerik:RadComboBoxItem Text="Save current page size" Value="Save" />
                    </Items>
                </telerik:RadComboBox>
            </div>
            <telerik:RadGrid ID="RadGrid1" runat="server" AllowPaging="true" PageSize="5" AutoGenerateColumns="false" DataKeyNames="HostID,Notes">
                <Columns>
                    <telerik:GridClientSelectColumn />
                    <asp:BoundField DataField="HostName" HeaderText="Host Name" />
                    <asp:BoundField DataField="HostType" HeaderText="Host Type" />
                    <asp:BoundField DataField="OperatingSystem" HeaderText="Operating System" />
                    <asp:BoundField DataField="SiteLocation" HeaderText="Site" />
                    <asp:TemplateField HeaderText="Notes">
                        <ItemTemplate><telerik:RadToolTip ID="RadToolTip1" runat="server" CssClass="toolTip" /></ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </telerik:RadGrid>
            <p><asp:LinkButton ID="AddButton" runat="server" CssClass="stLink" Text="Add Selected Hosts" />
                <asp:LinkButton ID="ReturnButton" runat="server" CssClass="stLink" Text="Return" /></p>
        </div>
    </telerik:RadAjaxPanel>
</form>
</body>
</html>
