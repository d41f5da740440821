Imports com.drarorio.www

' The ticker view and the quote client against the quote-service stand-in.
Public Class TickerTests

    ''' <summary>
    ''' Every placeholder is filled per symbol from the quote service, giving one paragraph per
    ''' symbol in the view.
    ''' </summary>
    Private Const Template As String = "<p>$(StockSymbol) $(LastTradePrice) $(PriceChange) $(PercentChange) $(CompanyName) $(StockExchange)</p>"

    ''' <summary>
    ''' Posts the settings form with a fixed header, the template above and a fixed footer, followed
    ''' by any extra field name/value pairs passed in.
    ''' </summary>
    Private Shared Sub SaveSettings(ByVal admin As Browser, ByVal ParamArray nameValues() As String)
        admin.Open("/Default.aspx?ctl=Module&Debug=True")
        Dim fields As New List(Of String) From {"ctr1$teHeader", "<h3>Quotes</h3>", "ctr1$teContent", Template, "ctr1$teFooter", "<i>end</i>"}
        fields.AddRange(nameValues)
        admin.PostBack("cmdUpdate", fields.ToArray())
    End Sub

    <Fact>
    Public Sub TheViewShowsTheInitialMessageThenEachSymbolBetweenHeaderAndFooter()
        Using site As New Site
            Dim visitor As New Browser(site)
            ' On a site with no symbols yet, the view shows the initial image plus links to
            ' settings and to adding a symbol.
            visitor.Open("/")
            Assert.Contains("<img src='" & site.BaseUrl & "/desktopmodules/Stock Quotes/Finance_DotNetNuke_Module1.jpg'>", visitor.Html)
            Assert.Contains("<a href=""/Default.aspx?ctl=Module&ModuleID=1"">settings</a>", visitor.Html)
            Assert.Contains("<a href=""/Default.aspx?ctl=Edit"">add a symbol</a>", visitor.Html)
            Dim admin As New Browser(site)
            admin.SignIn("admin")
            SaveSettings(admin, "ctr1$chkAllowPersonalize", "on")
            ' The symbol is stored in lower case, but the view prints the symbol field from the
            ' service's answer, which comes back in upper case.
            admin.AddSymbol("ibm", "2")
            admin.AddSymbol("MSFT", "1")
            Dim ann As New Browser(site)
            ann.SignIn("ann")
            ' With personalisation on, this symbol goes into that user's own list; the service
            ' does not know it.
            ann.AddSymbol("NOPE", "0")

            admin.Open("/Default.aspx")
            ' Rows follow sort order and are joined with no separator, while line feeds set off
            ' the header and footer; a fall shows its percent in parentheses.
            Assert.Contains("<h3>Quotes</h3>" & vbLf & "<p>MSFT 421.50 +1.25 +0.30% Microsoft Corporation NasdaqGS</p><p>IBM 198.10 -0.40 (-0.20%) International Business Machines NYSE</p>" & vbLf & "<i>end</i>", admin.Html)
            Assert.Contains("This message will appear within the trial version.", admin.Html)
            Assert.Contains("id=""ctr1_lnkManage"" href=""/Default.aspx?ctl=Manage""", admin.Html)
            ann.Open("/Default.aspx")
            ' The user's view has the shared rows followed by that user's own, and an unknown
            ' symbol fills every field after the first with N/A.
            Assert.Contains("<p>IBM 198.10 -0.40 (-0.20%) International Business Machines NYSE</p><p>NOPE N/A N/A N/A N/A N/A</p>", ann.Html)
            visitor.Open("/Default.aspx")
            ' An anonymous visitor sees only the shared symbols and no manage link.
            Assert.Contains("<p>MSFT 421.50", visitor.Html)
            Assert.DoesNotContain("NOPE", visitor.Html)
            Assert.DoesNotContain("ctr1_lnkManage", visitor.Html)
        End Using
    End Sub

    <Fact>
    Public Sub ChangesGetTheirArrowsAndClasses()
        Using site As New Site
            Dim admin As New Browser(site)
            admin.SignIn("admin")
            admin.Open("/Default.aspx")
            SaveSettings(admin, "ctr1$chkHighlightChanges", "on")
            SaveSettings(admin, "ctr1$txtPosChange", "rise", "ctr1$txtNegChange", "fall", "ctr1$chkHighlightChanges", "on", "ctr1$chkDisplayArrow", "on")
            admin.AddSymbol("MSFT", "1")
            admin.AddSymbol("IBM", "2")
            admin.Open("/Default.aspx")
            ' With highlighting and arrows on, the change gets an up or down arrow image and both
            ' the change and the percent are wrapped in the configured rise or fall class.
            Assert.Contains("<p>MSFT 421.50 <img src=""/desktopmodules/Stock Quotes\up.gif""><span class=""rise"">+1.25</span> <span class=""rise"">+0.30%</span>", admin.Html)
            Assert.Contains("<p>IBM 198.10 <img src=""/desktopmodules/Stock Quotes\dn.gif""><span class=""fall"">-0.40</span> <span class=""fall"">(-0.20%)</span>", admin.Html)
        End Using
    End Sub

    <Fact>
    Public Sub AServiceThatAnswersNothingGivesTheErrorTextForEachRow()
        Using site As New Site
            Dim admin As New Browser(site)
            admin.SignIn("admin")
            admin.Open("/Default.aspx")
            ' Points the module at a URL where no service answers, so every quote call fails.
            SaveSettings(admin, "ctr1$txtUrl", site.BaseUrl & "/desktopmodules/none.asmx")
            admin.AddSymbol("MSFT", "1")
            admin.AddSymbol("IBM", "2")
            admin.Open("/Default.aspx")
            Assert.StartsWith("<!DOCTYPE html>", admin.Html.TrimStart())
            ' The page still renders in full, and each failed symbol adds the error text once,
            ' with nothing between the two.
            Assert.Contains("<h3>Quotes</h3>" & vbLf & "Exception occurred - Please check web service URL within settings.Exception occurred - Please check web service URL within settings." & vbLf & "<i>end</i>", admin.Html)
        End Using
    End Sub

    <Fact>
    Public Sub TheQuoteClientReturnsTheServicesFields()
        Using site As New Site
            Dim client As New YahooQuoteWebService
            client.Url = site.BaseUrl & "/desktopmodules/Stock%20Quotes/ElriLioStockSearch.asmx"
            Dim quote() As String = client.GetQuote("msft")
            ' An answer has 19 fields; the check covers symbol, last price, change, the value at
            ' index 10, percent, name and exchange.
            Assert.Equal(19, quote.Length)
            Assert.Equal({"MSFT", "421.50", "+1.25", "420.25", "+0.30%", "Microsoft Corporation", "NasdaqGS"}, {quote(0), quote(1), quote(4), quote(10), quote(11), quote(15), quote(18)})
            Dim async As IAsyncResult = client.BeginGetQuote("IBM", Nothing, Nothing)
            ' The Begin/End pair gives the same fields as the plain call, checked here at indexes
            ' 0, 4 and 11.
            Assert.Equal({"IBM", "-0.40", "-0.20%"}, client.EndGetQuote(async).Where(Function(f, i) i = 0 Or i = 4 Or i = 11))
            Assert.Equal(Enumerable.Repeat("N/A", 18), client.GetQuote("ZZZ").Skip(1))
        End Using
    End Sub

End Class
