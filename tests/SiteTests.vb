' The module's actions, its edit, manage and settings views and users' own lists, through a started site as a user drives its forms.
Public Class SiteTests

    ''' <summary>
    ''' Joins the first cell of each row on the manage page with commas, so one string checks both
    ''' which rows exist and their order, e.g. "MSFT:1,IBM:2"; each first cell reads symbol, colon,
    ''' sort order.
    ''' </summary>
    Private Shared Function Rows(ByVal browser As Browser) As String
        Return String.Join(",", browser.ManageRows().Select(Function(r) r(0)))
    End Function

    <Fact>
    Public Sub ModuleActionsShowToTheEditorOnly()
        Using site As New Site
            Dim browser As New Browser(site)
            browser.Open("/Default.aspx")
            ' Before sign-in the page must carry no manage link, so the sign-in on the next line
            ' is what brings the actions in.
            Assert.DoesNotContain("<a href=""/Default.aspx?ctl=Manage"">", browser.Html)
            browser.SignIn("admin")
            Assert.Contains("<a href=""/Default.aspx?ctl=Edit"">Add Symbol</a>", browser.Html)
            Assert.Contains("<a href=""/Default.aspx?ctl=Manage"">Manage Symbols</a>", browser.Html)
        End Using
    End Sub

    <Fact>
    Public Sub EditorAddsSharedSymbolsAndTheValidatorsRefuseBadOnes()
        Using site As New Site
            Dim browser As New Browser(site)
            browser.SignInAsEditor()
            browser.AddSymbol("IBM", "2")
            Assert.Equal("/Default.aspx", browser.Url)
            browser.AddSymbol("MSFT", "1")
            ' An empty symbol and then a non-numeric sort order each leave the browser on the Edit
            ' URL, which is how the test sees that the validators refused the post.
            browser.AddSymbol("", "3")
            Assert.Equal("/Default.aspx?ctl=Edit", browser.Url)
            browser.AddSymbol("ORCL", "first")
            Assert.Equal("/Default.aspx?ctl=Edit", browser.Url)
            ' Cancel goes back to the default page; the refused ORCL entry must not have been
            ' stored, as the row check below shows.
            browser.PostBack("ctr1$cmdCancel")
            Assert.Equal("/Default.aspx", browser.Url)
            ' Rows come out by ascending sort order (1 before 2), not by the order they were
            ' added, and neither refused entry appears.
            Assert.Equal("MSFT:1,IBM:2", Rows(browser))
        End Using
    End Sub

    <Fact>
    Public Sub EditorEditsASymbolThroughItsManageLink()
        Using site As New Site
            Dim browser As New Browser(site)
            browser.SignInAsEditor()
            browser.AddSymbol("IBM", "2")
            ' The second cell of a manage row is the URL of that row's edit form, so opening it
            ' loads the existing symbol into the text box.
            browser.Open(browser.ManageRows()(0)(1))
            Assert.Contains("value=""IBM""", browser.Html)
            ' Pairs after the control name are form field names and values; updating rewrites the
            ' same row, so exactly one row remains with both new values.
            browser.PostBack("ctr1$cmdUpdate", "ctr1$txtSymbol", "AAPL", "ctr1$txtSortOrder", "7")
            Assert.Equal("AAPL:7", Rows(browser))
        End Using
    End Sub

    <Fact>
    Public Sub EditorDeletesASymbolAfterTheBrowserConfirms()
        Using site As New Site
            Dim browser As New Browser(site)
            browser.SignInAsEditor()
            browser.AddSymbol("IBM", "2")
            browser.AddSymbol("MSFT", "1")
            ' After sorting, index 1 is the sort-order-2 row, so deleting it must leave only the
            ' order-1 row.
            browser.Open(browser.ManageRows()(1)(1))
            ' The confirm prompt is rendered with HTML-encoded apostrophes, so the assertion
            ' matches that encoded form.
            Assert.Contains("return confirm(&#39;Are you sure you want to delete this item?&#39;);", browser.Html)
            browser.PostBack("ctr1$cmdDelete")
            Assert.Equal("/Default.aspx", browser.Url)
            Assert.Equal("MSFT:1", Rows(browser))
        End Using
    End Sub

    <Fact>
    Public Sub ManageListsTheEditorsSymbolsAndSendsAnonymousVisitorsBack()
        Using site As New Site
            Dim admin As New Browser(site)
            admin.SignInAsEditor()
            admin.AddSymbol("IBM", "1")
            Assert.Equal("IBM:1", Rows(admin))
            Assert.Contains("lnkAddNew"" href=""/Default.aspx?ctl=Edit""", admin.Html)
            Assert.Contains("lnkReturn"" href=""/Default.aspx""", admin.Html)
            ' A second Browser on the same site holds no sign-in, so it acts as an anonymous
            ' visitor and is sent back to the default page without the grid.
            Dim visitor As New Browser(site)
            visitor.Open("/Default.aspx?ctl=Manage")
            Assert.Equal("/Default.aspx", visitor.Url)
            Assert.DoesNotContain("dgSymbols", visitor.Html)
        End Using
    End Sub

    <Fact>
    Public Sub SettingsLoadAndSaveThroughBothLinks()
        Using site As New Site
            Dim browser As New Browser(site)
            browser.SignIn("admin")
            browser.Open("/Default.aspx?ctl=Module")
            ' Without Debug=True the settings form hides the service URL box and the CSS class
            ' panel.
            Assert.DoesNotContain("txtUrl", browser.Html)
            Assert.DoesNotContain("pnlCssClass", browser.Html)
            browser.Open("/Default.aspx?ctl=Module&Debug=True")
            ' The default service URL is built from the running site's base URL, so it matches
            ' whatever port the site started on.
            Assert.Contains("value=""" & site.BaseUrl & "/desktopmodules/Stock Quotes/ElriLioStockSearch.asmx""", browser.Html)
            ' Posting back only the checkbox makes the server show the rise and fall CSS class
            ' fields without saving anything.
            browser.PostBack("ctr1$chkHighlightChanges", "ctr1$chkHighlightChanges", "on")
            Assert.Contains("CSS class of a rise", browser.Html)
            ' The save button's name has no ctr1$ prefix, unlike the other fields; a successful
            ' save redirects to the default page.
            browser.PostBack("cmdUpdate", "ctr1$teHeader", "<h3>Quotes</h3>", "ctr1$teContent", "$(StockSymbol)", "ctr1$teFooter", "<i>end</i>", "ctr1$txtUrl", "http://127.0.0.1:9/q.asmx",
                             "ctr1$txtPosChange", "up", "ctr1$txtNegChange", "down", "ctr1$chkAllowPersonalize", "on", "ctr1$chkDisplayArrow", "on")
            Assert.Equal("/Default.aspx", browser.Url)
            browser.Open("/Default.aspx?ctl=Module&Debug=True")
            For Each expected As String In {"<h3>Quotes</h3></textarea>", "$(StockSymbol)</textarea>", "<i>end</i></textarea>", "value=""http://127.0.0.1:9/q.asmx""", "value=""up""", "value=""down""",
                                             "ctr1$chkAllowPersonalize"" checked", "ctr1$chkHighlightChanges"" checked", "ctr1$chkDisplayArrow"" checked"}
                ' Saved values are rendered HTML-encoded in the textareas and inputs, so the page
                ' is decoded before matching.
                Assert.Contains(expected, Net.WebUtility.HtmlDecode(browser.Html))
            Next
            ' Nothing as a value unchecks the arrow box; only the footer text changes, so the page
            ' must show the earlier header with the new footer.
            browser.PostBack("ctr1$cmdUpdateSettings", "ctr1$teFooter", "<i>fin</i>", "ctr1$chkDisplayArrow", Nothing)
            Assert.Equal("/Default.aspx", browser.Url)
            Assert.Contains("<h3>Quotes</h3>", browser.Html)
            Assert.Contains("<i>fin</i>", browser.Html)
            browser.Open("/Default.aspx?ctl=Module")
            ' The unchecked arrow setting must survive a fresh load without Debug, proving it was
            ' stored and not just echoed back.
            Assert.DoesNotContain("ctr1$chkDisplayArrow"" checked", browser.Html)
        End Using
    End Sub

    <Fact>
    Public Sub UsersKeepTheirOwnSymbolsWhenPersonalisationIsAllowed()
        Using site As New Site
            Dim admin As New Browser(site)
            admin.SignInAsEditor()
            admin.AddSymbol("IBM", "1")
            Dim ann As New Browser(site)
            ann.SignIn("ann")
            ann.Open("/Default.aspx?ctl=Edit")
            ' Before personalisation is allowed, a non-editor user who opens Edit is redirected to
            ' the default page.
            Assert.Equal("/Default.aspx", ann.Url)
            admin.Open("/Default.aspx?ctl=Module")
            admin.PostBack("cmdUpdate", "ctr1$chkAllowPersonalize", "on")
            ann.AddSymbol("ANN", "0")
            ' Once allowed, each user's manage list holds only that user's own symbols, and the
            ' editor's shared list is left unchanged.
            Assert.Equal("ANN:0", Rows(ann))
            Assert.Equal("IBM:1", Rows(admin))
            Dim sharedLink As String = admin.ManageRows()(0)(1)
            ann.Open(sharedLink)
            ' A user who opens the edit link of a shared row is redirected rather than shown the
            ' form.
            Assert.Equal("/Default.aspx", ann.Url)
        End Using
    End Sub

End Class
