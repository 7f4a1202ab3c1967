<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of MelviBex.ChangePasswordModel)" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Change password</h2>
    <p>Passwords must be at least <%: ViewData("PasswordLength") %> characters long.</p>
    <% Using Html.BeginForm() %>
        <%: Html.ValidationSummary(True) %>
        <%: Html.EditorForModel() %>
        <input type="submit" value="Change password" />
    <% End Using %>
</asp:Content>
