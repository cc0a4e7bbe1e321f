<%@ Page Title="Job Status" Language="C#" MasterPageFile="~/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ID="StatusContent" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Job Status</h2>
    <p class="status-line">
        Version <span id="ProgVersion"><%: ViewData["ProgVersion"] %></span>
        <span id="FilterMsg"><%: ViewData["FilterMsg"] %></span>
        <a href="<%: Url.Content("~/JobFilter/Status?ReturnPage=Status") %>">Job filters</a>
    </p>
    <div id="jobs"></div>
</asp:Content>
