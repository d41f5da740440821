<%@ Control AutoEventWireup="false" Inherits="ElriLio.DNN.Modules.StockTicker.StockTickerEdit" %>
<table>
  <tr>
    <td>Symbol</td>
    <td><asp:TextBox id="txtSymbol" runat="server" MaxLength="20" />
      <asp:RequiredFieldValidator id="rqSymbol" runat="server" ControlToValidate="txtSymbol" ErrorMessage="A symbol is required." Display="Dynamic" /></td>
  </tr>
  <tr>
    <td>Sort order</td>
    <td><asp:TextBox id="txtSortOrder" runat="server" Text="0" />
      <asp:RequiredFieldValidator id="rqSortOrder" runat="server" ControlToValidate="txtSortOrder" ErrorMessage="A sort order is required." Display="Dynamic" />
      <asp:RangeValidator id="rvSortOrder" runat="server" ControlToValidate="txtSortOrder" Type="Integer" MinimumValue="0" MaximumValue="2147483647" ErrorMessage="The sort order must be a whole number." Display="Dynamic" /></td>
  </tr>
</table>
<p>
  <asp:LinkButton id="cmdUpdate" runat="server" Text="Update" />
  <asp:LinkButton id="cmdCancel" runat="server" Text="Cancel" CausesValidation="false" />
  <asp:LinkButton id="cmdDelete" runat="server" Text="Delete" CausesValidation="false" Visible="false" />
</p>
