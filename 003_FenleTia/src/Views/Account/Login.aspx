<%@ Page Title="Sign in" Language="C#" MasterPageFile="~/Site.Master" Inherits="System.Web.Mvc.ViewPage" %>
<asp:Content ID="LoginContent" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <h2>Sign in</h2>
    <% if (ViewData["Error"] != null) { %>
    <div class="WebErrorMessage"><%: ViewData["Error"] %></div>
    <% } %>
    <input type="hidden" name="ReturnUrl" value="<%: ViewData["ReturnUrl"] %>" />
    <p>
        <label for="UserName">User name</label>
        <input type="text" id="UserName" name="UserName" value="<%: ViewData["UserName"] %>" />
    </p>
    <p>
        <label for="Password">Password</label>
        <input type="password" id="Password" name="Password" />
    </p>
    <p>
        <input type="submit" value="Sign in" />
    </p>
</asp:Content>
