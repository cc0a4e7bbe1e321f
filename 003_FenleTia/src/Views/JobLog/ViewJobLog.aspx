<%@ Page Title="Job Log" Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="true" Inherits="FenleTia.Views.JobLog.ViewJobLog" %>
<asp:Content ID="JobLogContent" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <telerik:RadAjaxManagerProxy ID="RadAjaxManagerProxy1" runat="server" />
    <asp:Panel ID="panelPage" runat="server">
        <h2><asp:Literal ID="lblLogHeader" runat="server" /></h2>
        <p>
            <telerik:RadComboBox ID="comboJobs" runat="server" DataTextField="DisplayName" DataValueField="ExecId" AutoPostBack="true"
                OnDataBinding="comboJobs_DataBinding" OnSelectedIndexChanged="comboJobs_SelectedIndexChanged" />
        </p>
        <p>
            <asp:CheckBox ID="chkShowDetails" runat="server" Text="Details" />
            <asp:CheckBox ID="chkShowAdds" runat="server" Text="Adds" Checked="true" />
            <asp:CheckBox ID="chkShowReplaces" runat="server" Text="Replaces" Checked="true" />
            <asp:CheckBox ID="chkShowDeletes" runat="server" Text="Deletes" Checked="true" />
            <asp:CheckBox ID="chkShowAlters" runat="server" Text="Alters" Checked="true" />
            <telerik:RadButton ID="btnRefresh" runat="server" Text="Refresh" OnClick="btnRefresh_Click" />
        </p>
        <asp:Panel ID="panelSegments" runat="server" Visible="false">
            <asp:Literal ID="lblRecordCount" runat="server" />
        </asp:Panel>
        <asp:Panel ID="panelSegments2" runat="server" Visible="false">
            Segment <telerik:RadComboBox ID="comboSegments" runat="server" AutoPostBack="true" />
        </asp:Panel>
        <spi:WebErrorMessage ID="WebErrorMessage" runat="server" />
        <telerik:RadGrid ID="gridLog" runat="server" AutoGenerateColumns="false" EnableViewState="false"
            OnNeedDataSource="gridLog_NeedDataSource" OnBiffExporting="gridLog_BiffExporting" OnItemCommand="gridLog_ItemCommand">
            <MasterTableView>
                <Columns>
                    <telerik:GridTemplateColumn UniqueName="EventIconPath" DataField="EventIconPath" HeaderText="">
                        <ItemTemplate><asp:Image ID="imgEvent" runat="server" ImageUrl='<%# Eval("EventIconPath") %>' AlternateText='<%# Eval("EventTypeText") %>' /></ItemTemplate>
                    </telerik:GridTemplateColumn>
                    <telerik:GridBoundColumn UniqueName="EventTimeMultiLine" DataField="EventTimeMultiLine" HeaderText="Time" HtmlEncode="false" />
                    <telerik:GridBoundColumn UniqueName="EventTime" DataField="EventTime" HeaderText="Local Time" Visible="false" />
                    <telerik:GridBoundColumn UniqueName="EventDesc" DataField="EventDesc" HeaderText="Event" HtmlEncode="false" />
                    <telerik:GridBoundColumn UniqueName="EventDescForExport" DataField="EventDescForExport" HeaderText="Event" Visible="false" />
                </Columns>
            </MasterTableView>
        </telerik:RadGrid>
        <p>
            <telerik:RadButton ID="btnExportExcel" runat="server" Text="Export Excel" OnClick="btnExportExcel_Click" />
            <telerik:RadButton ID="btnExportCSV" runat="server" Text="Export CSV" OnClick="btnExportCSV_Click" />
        </p>
    </asp:Panel>
</asp:Content>
