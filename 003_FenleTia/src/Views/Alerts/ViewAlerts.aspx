<%@ Page Title="Alerts" Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="true" CodeBehind="ViewAlerts.aspx.cs" Inherits="FenleTia.Views.Alerts.ViewAlerts" %>
<asp:Content ID="AlertsHead" ContentPlaceHolderID="head" runat="server">
    <style type="text/css">.alerts td { white-space: pre-line; vertical-align: top; }</style>
    <script type="text/javascript">
        // The grid shows event times in the browser's zone: minutes east of UTC.
        document.cookie = "ZoneOffsetMinutes=" + (-new Date().getTimezoneOffset()) + "; path=/";
        function checkAll(id) {
            var boxes = document.getElementsByTagName("input");
            for (var i = 0; i < boxes.length; i++)
                if (boxes[i].type == "checkbox" && boxes[i].id.match(new RegExp("_" + id + "$"))) boxes[i].checked = true;
            return false;
        }
    </script>
</asp:Content>
<asp:Content ID="AlertsContent" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <telerik:RadAjaxManagerProxy ID="RadAjaxManagerProxy1" runat="server" />
    <asp:Panel ID="panelPage" runat="server">
        <h2>Alerts: <asp:Literal ID="lblJobName" runat="server" /></h2>
        <p><asp:Literal ID="lblServer" runat="server" /></p>
        <p>
            <asp:CheckBox ID="chkIncludeResolved" runat="server" Text="Include resolved" />
            <asp:CheckBox ID="chkOnlyLastExec" runat="server" Text="Only last execution" />
        </p>
        <p>
            From <telerik:RadDateTimePicker ID="timeLow" runat="server" />
            to <telerik:RadDateTimePicker ID="timeHigh" runat="server" />
            <telerik:RadButton ID="btnRefresh" runat="server" Text="Refresh" OnClick="btnRefresh_Click" />
        </p>
        <p>
            <telerik:RadButton ID="btnCheckAllRetry" runat="server" Text="Check all Retry" OnClientClick="return checkAll('chkRetry');" />
            <telerik:RadButton ID="btnCheckAllResolved" runat="server" Text="Check all Resolved" OnClientClick="return checkAll('chkResolved');" />
            <telerik:RadButton ID="btnPerformActions" runat="server" Text="Perform actions" OnClick="btnPerformActions_Click" />
        </p>
        <spi:WebErrorMessage ID="WebErrorMessage" runat="server" />
        <telerik:RadGrid ID="gridAlerts" runat="server" CssClass="alerts" AutoGenerateColumns="false" OnNeedDataSource="gridAlerts_NeedDataSource">
            <MasterTableView DataKeyNames="AlertId,MFTAlertId" NoMasterRecordsText="No alerts to display.">
                <Columns>
                    <telerik:GridBoundColumn DataField="AlertTypeText" HeaderText="Type" />
                    <telerik:GridBoundColumn DataField="EventTimeLocal" HeaderText="Event Time" />
                    <telerik:GridBoundColumn DataField="StatusAlert.Message" HeaderText="Message" />
                    <telerik:GridTemplateColumn UniqueName="Resolved" HeaderText="Resolved">
                        <ItemTemplate>
                            <asp:CheckBox ID="chkResolved" runat="server" Checked='<%# (bool)Eval("IsResolved") %>' ToolTip='<%# Eval("IsResolvedTooltip") %>' />
                        </ItemTemplate>
                    </telerik:GridTemplateColumn>
                    <telerik:GridTemplateColumn UniqueName="Retry" HeaderText="Retry">
                        <ItemTemplate>
                            <asp:CheckBox ID="chkRetry" runat="server" Checked='<%# (bool)Eval("RetryEvent") %>' />
                        </ItemTemplate>
                    </telerik:GridTemplateColumn>
                </Columns>
            </MasterTableView>
        </telerik:RadGrid>
    </asp:Panel>
</asp:Content>
