<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of MelviBex.LogOnModel)" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Log on</h2>
    <% Using Html.BeginForm() %>
        <%: Html.ValidationSummary(True) %>
        <%: Html.EditorForModel() %>
        <input type="submit" value="Log on" />
    <% End Using %>
</asp:Content>
