<%@ WebService Class="QuoteService.ElriLioStockSearch" %>
