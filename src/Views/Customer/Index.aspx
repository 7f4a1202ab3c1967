<%@ Page Language="VB" MasterPageFile="~/Views/Shared/Site.Master" Inherits="System.Web.Mvc.ViewPage(Of System.Collections.Generic.IEnumerable(Of MelviBex.Customer))" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Customers</h2>
    <p><%: Html.ActionLink("Create a customer", "Create") %></p>
    <table>
        <tr><th>Name</th><th>Email</th><th>Credit limit</th><th>Marketing opt-in</th><th>Anniversary date</th><th></th></tr>
        <% For Each item As MelviBex.Customer In Model %>
        <tr>
            <td><%: item.Name %></td>
            <td><%: item.Email %></td>
            <td><%: item.CreditLimit %></td>
            <td><%: item.MarketingOptIn %></td>
            <td><%: String.Format("{0:d}", item.AnniversaryDate) %></td>
            <td><%: Html.ActionLink("Edit", "Edit", New With {.id = item.CustomerId}) %></td>
        </tr>
        <% Next %>
    </table>
</asp:Content>
