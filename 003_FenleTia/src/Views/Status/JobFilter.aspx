<%@ Page Title="Job Filters" Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="true" CodeBehind="JobFilter.aspx.cs" Inherits="FenleTia.Views.Status.JobFilter" %>
<asp:Content ID="FilterContent" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <telerik:RadAjaxManagerProxy ID="RadAjaxManagerProxy1" runat="server" />
    <asp:Panel ID="panelPage" runat="server">
        <h2>Job Filters</h2>
        <p>
            <label for="<%= txtJobFilters.ClientID %>">Job names, one per line (* and ? match any characters / one character)</label><br />
            <telerik:RadTextBox ID="txtJobFilters" runat="server" TextMode="MultiLine" Rows="6" Columns="60" />
        </p>
        <p>
            <label for="<%= txtGroupFilters.ClientID %>">Groups, one per line</label><br />
            <telerik:RadTextBox ID="txtGroupFilters" runat="server" TextMode="MultiLine" Rows="6" Columns="60" />
        </p>
        <spi:WebErrorMessage ID="WebErrorMessage" runat="server" />
        <p>
            <telerik:RadButton ID="btnCancel" runat="server" Text="Cancel" OnClick="btnCancel_Click" />
            <telerik:RadButton ID="btnClearFilter" runat="server" Text="Clear" OnClick="btnClearFilter_Click" />
            <telerik:RadButton ID="btnSave" runat="server" Text="Save" OnClick="btnSave_Click" />
        </p>
    </asp:Panel>
</asp:Content>
