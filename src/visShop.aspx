<%@ Page Language="C#" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="norraNix.visShop" %>
<%@ Register TagPrefix="uc" TagName="AssignGiftDialog" Src="~/Controls/AssignGiftDialog.ascx" %>
<%@ Import Namespace="Vista.Web.Language" %>
<asp:Content ContentPlaceHolderID="MetaTags" runat="server">
    <title><%: LanguageManager.GetText("Shop", "Title") %></title>
</asp:Content>
<asp:Content ContentPlaceHolderID="ContentBody" runat="server">
    <form id="visShop" runat="server">
        <h1><%: LanguageManager.GetText("Shop", "Title") %></h1>
        <% if (!string.IsNullOrEmpty(PageData.ValidationErrors)) { %><p class="error"><%: PageData.ValidationErrors %></p><% } %>
        <% foreach (var tab in PageData.Tabs) { %>
        <fieldset id="<%: tab.Key %>" class="shop-tab">
            <legend><%: tab.Name %></legend>
            <table>
                <% foreach (var item in tab.Items) { %>
                <tr class="shop-item">
                    <td class="shop-item-name"><%: item.Description %> <small><%: item.ExtendedDescription %></small></td>
                    <td class="shop-item-price"><%: item.PriceForDisplay %></td>
                    <td><input type="number" min="0" max="<%= item.MaxQuantity %>" name="<%: item.Key %>" value="<%= item.Quantity %>" /></td>
                    <td><% if (item.IsGiftable) { %><button type="button" onclick="AssignGift.open('<%: item.Id %>', '<%: HttpUtility.JavaScriptStringEncode(item.Description) %>')"><%: LanguageManager.GetText("Shop", "Gift") %></button><% } %></td>
                </tr>
                <% } %>
            </table>
        </fieldset>
        <% } %>
        <uc:AssignGiftDialog ID="assignGiftDialog" runat="server" />
        <button id="btnShopCheckout" runat="server" type="submit"><%: LanguageManager.GetText("Shop", "Checkout") %></button>
        <it:CartControl ID="cartControl" runat="server" />
        <input id="txtDateOrderChanged" type="hidden" runat="server" />
    </form>
</asp:Content>
