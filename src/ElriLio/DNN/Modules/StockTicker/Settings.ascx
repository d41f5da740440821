<%@ Control AutoEventWireup="false" Inherits="ElriLio.DNN.Modules.StockTicker.Settings" %>
<%@ Register TagPrefix="dnn" Namespace="DotNetNuke.UI.UserControls" Assembly="DotNetNuke" %>
<p><asp:CheckBox id="chkAllowPersonalize" runat="server" Text="Allow users to keep their own symbols" /></p>
<p>Header template<br /><dnn:TextEditor id="teHeader" runat="server" /></p>
<p>Ticker template<br /><dnn:TextEditor id="teContent" runat="server" /><br />
  <asp:Label id="lblAvailableSymbols" runat="server" Text="Tokens such as $(StockSymbol), $(LastTradePrice), $(PriceChange), $(PercentChange), $(CompanyName)." />
  <asp:HyperLink id="hypExtendedTokens" runat="server" /> <asp:HyperLink id="hypContentTemplates" runat="server" /></p>
<p>Footer template<br /><dnn:TextEditor id="teFooter" runat="server" /></p>
<table runat="server">
  <tr id="RowURL" runat="server">
    <td runat="server">Service URL <asp:TextBox id="txtUrl" runat="server" Columns="60" />
      <asp:RequiredFieldValidator id="rqUrl" runat="server" ControlToValidate="txtUrl" ErrorMessage="A service URL is required." Display="Dynamic" /></td>
  </tr>
</table>
<p><asp:CheckBox id="chkHighlightChanges" runat="server" AutoPostBack="true" /></p>
<asp:Panel id="pnlCssClass" runat="server" Visible="false">
  <p><asp:Label id="lblPosChange" runat="server" /> <asp:TextBox id="txtPosChange" runat="server" /></p>
  <p><asp:Label id="lblNegChange" runat="server" /> <asp:TextBox id="txtNegChange" runat="server" /></p>
</asp:Panel>
<p><asp:CheckBox id="chkDisplayArrow" runat="server" /></p>
<p><asp:LinkButton id="cmdUpdateSettings" runat="server" Text="Save Settings" /></p>
