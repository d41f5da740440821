<%@ Control AutoEventWireup="false" Inherits="ElriLio.DNN.Modules.StockTicker.StockTicker" %>
<asp:Literal id="ltHeader" runat="server" />
<asp:Repeater id="rptSymbols" runat="server">
  <ItemTemplate><asp:Literal id="ltSymbolText" runat="server" /></ItemTemplate>
</asp:Repeater>
<asp:Literal id="ltFooter" runat="server" />
<p>
  <asp:HyperLink id="lnkAddNew" runat="server" Text="Add Symbol" Visible="false" />
  <asp:HyperLink id="lnkManage" runat="server" Text="Manage Symbols" Visible="false" />
</p>
