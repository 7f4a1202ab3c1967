<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of MelviBex.Customer)" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Edit customer</h2>
    <% Using Html.BeginForm() %>
        <%: Html.ValidationSummary(True) %>
        <%: Html.EditorForModel() %>
        <input type="submit" value="Save" />
    <% End Using %>
    <p><%: Html.ActionLink("Back to the list", "Index") %></p>
</asp:Content>
