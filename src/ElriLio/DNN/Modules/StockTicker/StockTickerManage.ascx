<%@ Control AutoEventWireup="false" Inherits="ElriLio.DNN.Modules.StockTicker.StockTickerManage" %>
<asp:Label id="lblAllSymbols" runat="server" Text="Symbols" />
<asp:DataGrid id="dgSymbols" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:BoundColumn DataField="StockSymbol" HeaderText="Symbol" />
    <asp:BoundColumn DataField="SortOrder" HeaderText="Sort order" />
    <asp:TemplateColumn>
      <ItemTemplate><asp:HyperLink id="lnkEdit" runat="server" Text="Edit" /></ItemTemplate>
    </asp:TemplateColumn>
  </Columns>
</asp:DataGrid>
<p>
  <asp:HyperLink id="lnkAddNew" runat="server" Text="Add Symbol" />
  <asp:HyperLink id="lnkReturn" runat="server" Text="Return" />
</p>
