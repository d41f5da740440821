Imports DotNetNuke
Imports DotNetNuke.Security
Imports DotNetNuke.Modules.Actions
Imports DotNetNuke.Entities
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports ElriLio.DNN.Modules.StockTicker.Business
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace ElriLio.DNN.Modules.StockTicker

    ''' <summary>
    ''' Renders a DotNetNuke module that shows one templated stock quote for each configured symbol.
    ''' On load it may first show a one-time introductory header and stop. Otherwise it runs a
    ''' trial-period check against an encoded start time kept in host settings, binds the symbol
    ''' list to a repeater, and fills the header and footer literals from module settings. Each
    ''' repeater row calls the quote web service for its symbol and replaces $(Token) placeholders
    ''' in the TickerTemplate setting with the returned fields, cleaned by TrimQuotes and, for
    ''' change fields, decorated by FormatChanges. ModuleActions offers the same add and manage
    ''' links as the page, under the same visibility rule.
    ''' </summary>
    Public MustInherit Class StockTicker
        Inherits Entities.Modules.PortalModuleBase
        Implements Entities.Modules.IActionable

#Region " Web Form Designer Generated Code "

        ''' <summary>
        ''' Shifts every character by 128: codes below 128 gain 128 and codes above 128 lose 128.
        ''' Because of this, a string of characters below 128 comes back unchanged after two passes.
        ''' Page_Load relies on this by calling the same function to encode the SQExpire value when
        ''' writing it and to decode it when reading it. For example, "1" (code 49) becomes
        ''' Chr(177), and Chr(177) becomes "1" again.
        ''' </summary>
        Public Function DFCrypt(ByVal Text As String) As String
            Dim i As Integer
            Dim CryptChar As String
            ' Len and Mid are 1-based, so the loop runs from 1 to Len(Text). An empty string skips
            ' the loop and is returned as it came in.
            For i = 1 To Len(Text)
                If Asc(Mid(Text, i, 1)) < 128 Then
                    ' CryptChar is a String, so the shifted integer is held as decimal text and
                    ' converted back to a number by Chr on the assignment below.
                    CryptChar = Asc(Mid(Text, i, 1)) + 128
                ElseIf Asc(Mid(Text, i, 1)) > 128 Then
                    CryptChar = Asc(Mid(Text, i, 1)) - 128
                End If
                ' The Mid statement overwrites one character in place in Text. Text is passed
                ' ByVal, so only the function's local copy changes.
                Mid(Text, i, 1) = Chr(CryptChar)
            Next
            DFCrypt = Text
        End Function

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub
        ''' <summary>
        ''' Gets one row per StockTickerInfo. Each row's text is built in rptSymbols_ItemDataBound.
        ''' </summary>
        Protected WithEvents rptSymbols As System.Web.UI.WebControls.Repeater
        ''' <summary>
        ''' Points to the module's default edit control. It is shown only to signed-in users who can
        ''' edit the module, or to any signed-in user when personalization is allowed.
        ''' </summary>
        Protected WithEvents lnkAddNew As System.Web.UI.WebControls.HyperLink
        Protected WithEvents lnkManage As System.Web.UI.WebControls.HyperLink
        ''' <summary>
        ''' Holds the one-time introduction on a module's first view. On later views it holds the
        ''' TickerHeaderTemplate setting.
        ''' </summary>
        Protected WithEvents ltHeader As System.Web.UI.WebControls.Literal
        ''' <summary>
        ''' Holds the TickerFooterTemplate setting, the trial-expiry message, and the trial note
        ''' that is appended at the end of Page_Load.
        ''' </summary>
        Protected WithEvents ltFooter As System.Web.UI.WebControls.Literal

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        ''' <summary>
        ''' Runs the designer's initialization before Load. Page_Load needs the controls above to be
        ''' wired up before it runs.
        ''' </summary>
        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region


        ''' <summary>
        ''' Cleans one raw web-service field before it goes into the template. The steps are: strip
        ''' surrounding spaces, strip leading and trailing quote, CR and LF characters, remove any
        ''' quotes left inside, then HTML-encode the result. For example, a field arriving as
        ''' "A&amp;B" in quotes followed by CRLF becomes A&amp;amp;B.
        ''' </summary>
        Private Function TrimQuotes(ByVal text As String) As String
            Dim Quotes() As Char
            ' ReDim with upper bound 2 gives three slots, indices 0 to 2, one for each character
            ' set below.
            ReDim Quotes(2)
            Quotes(0) = ControlChars.Quote
            Quotes(1) = ControlChars.Cr
            Quotes(2) = ControlChars.Lf

            ' VB Trim removes only spaces. This step clears them first so the character trim on
            ' the next line can reach quotes or line breaks that sit behind spaces.
            text = Trim(text)
            text = text.Trim(Quotes)
            ' Quotes inside the value are removed, not just those at the ends, so a value such as
            ' 1"2 becomes 12.
            text = text.Replace(ControlChars.Quote, "")

            ' Encoding comes last so that the quote and CR/LF stripping works on the raw
            ' characters. The value then enters the template as literal text rather than markup.
            Return System.Web.HttpUtility.HtmlEncode(text)
        End Function

        ''' <summary>
        ''' Runs in this order: the one-time introduction, a trial check, symbol binding and link
        ''' setup, header and footer templates, a second trial check, and finally the trial note.
        ''' Several branches end with Exit Sub. In those cases the later steps, including the
        ''' appended trial note, do not run.
        ''' </summary>
        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Check for expired license and disable module if so  
            Dim Invalid As Boolean = True
            ' Any error while preparing the introduction is swallowed, and loading continues with
            ' the normal display.
            Try

                ' A new module has no DynamicInitialUpgrade setting. Its Nothing value is unequal
                ' to "Yes" in VB string comparison, so the introduction shows on the first view.
                Dim strInitialMessageShown As String = Me.Settings("DynamicInitialUpgrade")

                If strInitialMessageShown <> "Yes" Then
                    Dim strDNNLogo As String = PortalSettings.PortalAlias.HTTPAlias.ToString + "/desktopmodules/Stock Quotes/Finance_DotNetNuke_Module1.jpg"
                    If Left(strDNNLogo, 4) <> "http" Then
                        strDNNLogo = "http://" & strDNNLogo
                    End If
                    ltHeader.Text = "<span style='background-color: white;'><table width='100%'  style='background-color: white;'><tr><td><img src='" & strDNNLogo & "'><BR><BR>" & Localization.GetString("DisplayInitialMessage.Text", LocalResourceFile)
                    ' The localized text carries URL-encoded [Settings] and [AddSymbol] tokens.
                    ' These are swapped for the module settings page URL and the default edit URL.
                    ltHeader.Text = ltHeader.Text.Replace("%5BSettings%5D", NavigateURL(TabId(), PortalSettings, "Module", "ModuleID=" & ModuleId))
                    ltHeader.Text = ltHeader.Text.Replace("%5BAddSymbol%5D", EditUrl("Edit"))
                    ltHeader.Text &= "</td></tr></table></span>"
                    Dim objModules As Entities.Modules.ModuleController = New Entities.Modules.ModuleController
                    ' Stores "Yes" so later loads skip this block. The Exit Sub that follows means
                    ' the symbols are not bound on this first view.
                    objModules.UpdateModuleSetting(ModuleId, "DynamicInitialUpgrade", "Yes")
                    Exit Sub
                End If
            Catch
            End Try
            ' Anything that escapes the inner handlers from here on is passed to DotNetNuke's
            ' module-load exception handling.
            Try
                ' Invalid is set True where it is declared, and nothing in this method changes it,
                ' so this check runs on every load.
                If Invalid = True Then
                    Try

                        ' When no start time is stored yet, the current time is saved, encoded
                        ' with DFCrypt, as the start of the trial period.
                        If HostSettings("SQExpire") = "" Then
                            Dim objHostSettings As New Entities.Host.HostSettingsController
                            objHostSettings.UpdateHostSetting("SQExpire", DFCrypt(Now.ToString))
                        End If
                        Dim CurDat As Date
                        Dim HExp As String
                        CurDat = Now
                        ' Decodes the stored value back to date text. Both Now.ToString when
                        ' writing and CDate when reading use the server's current culture.
                        HExp = DFCrypt(HostSettings("SQExpire"))
                        Dim CalDay As Long
                        ' DateDiff with Day counts the day boundaries crossed between the stored
                        ' start and now. If the start was stored on day 1, a view on day 21 gives
                        ' 20 and the module keeps working; a view on day 22 gives 21, which is
                        ' over 20, so the expiry message shows.
                        CalDay = DateDiff(DateInterval.Day, CDate(HExp), CurDat)
                        If CalDay > 20 Then
                            ltFooter.Visible = True
                            ' Replaces the footer text with the expiry message. The Exit Sub below
                            ' then stops the symbols from being bound or shown.
                            ltFooter.Text = "<p class='Head'>The trial version of Stock Quote Module has expired</p><BR><BR>"
                            ltFooter.Text &= "<BR><B>Note: This is a trial version of <a href='http://www.modulevendor.example/Products/DNNModules/StockQuote/tabid/373/language/en-US/Default.aspx' target='_blank'>Stock Quote Module.</a> To purchase the module you can visit <a href='http://www.modulevendor.example' target='_blank'>www.modulevendor.example</a> or view other <a href='http://www.modulevendor.example/default.aspx?TabID=367' target='_blank'>DotNetNuke Modules.</a><BR><BR> Have questions? Post them to our <a href='http://www.modulevendor.example/Products/ProductForums/tabid/727/view/topics/forumid/27/language/en-US/Default.aspx' target='_blank'>product forums for Stock Quote Module.</a></B>"
                            Exit Sub
                        End If
                    Catch
                        ' When reading, decoding or parsing the start time fails, the start is
                        ' reset to now in both the portal and host settings, and loading
                        ' continues.
                        PortalSettings.UpdatePortalSetting(PortalId, "SQExpire", DFCrypt(Now.ToString))
                        Dim objHostSettings2 As New Entities.Host.HostSettingsController
                        objHostSettings2.UpdateHostSetting("SQExpire", DFCrypt(Now.ToString))
                    End Try
                End If
                ' Determine whether the user can save changes in the modules
                Dim objCtrl As New StockTickerController
                ' A missing AllowPersonalize setting leaves this False. Text that is not a boolean
                ' makes Convert.ToBoolean throw, and the outer handler then takes over.
                Dim AllowPersonalize As Boolean = False
                If Not Settings.Item("AllowPersonalize") Is Nothing Then
                    AllowPersonalize = Convert.ToBoolean(Settings.Item("AllowPersonalize"))
                End If

                ' The list is bound, and so the web service is called, only on the first request
                ' for the page, not on postbacks.
                If Not Page.IsPostBack Then
                    Dim arrStockTicker As ArrayList
                    ' The module-level symbols come first in the list.
                    arrStockTicker = objCtrl.ListByModules(ModuleId, PortalId)

                    ' Is the current user a registered user? Are they allowed to personalization 
                    ' this module? Has the module administrator setup any default personalization
                    ' settings?
                    If Request.IsAuthenticated And Not IsEditable And AllowPersonalize Then
                        Dim arrPersonal As ArrayList
                        arrPersonal = objCtrl.ListByModulesForUser(ModuleId, PortalId, UserId)

                        Dim ctr As StockTickerInfo
                        For Each ctr In arrPersonal
                            ' Each personal entry goes after the module's own symbols, so they
                            ' render after them and any duplicates appear twice.
                            arrStockTicker.Add(ctr)
                        Next
                    End If

                    ' Binding raises ItemDataBound once per entry, and each of those events makes
                    ' its own web-service call.
                    rptSymbols.DataSource = arrStockTicker
                    rptSymbols.DataBind()
                End If

                ' EditUrl with no key points to the default edit control, while the "Manage" key
                ' below points to the manage control. Both links share one visibility rule, which
                ' ModuleActions also uses.
                lnkAddNew.NavigateUrl = EditUrl()
                lnkAddNew.Visible = (Request.IsAuthenticated And (IsEditable Or AllowPersonalize))
                lnkManage.NavigateUrl = EditUrl("Manage")
                lnkManage.Visible = (Request.IsAuthenticated And (IsEditable Or AllowPersonalize))
                ' Convert.ToString turns a missing setting into an empty string, so an unset
                ' template shows nothing rather than failing.
                ltHeader.Text = Convert.ToString(Me.Settings.Item("TickerHeaderTemplate"))
                ltFooter.Text = Convert.ToString(Me.Settings.Item("TickerFooterTemplate"))
                ' Repeats the trial check after binding. An expiry found here overwrites the
                ' footer template that was just set.
                If Invalid = True Then
                    Try
                        If HostSettings("SQExpire") = "" Then
                            Dim objHostSettings2 As New Entities.Host.HostSettingsController
                            objHostSettings2.UpdateHostSetting("SQExpire", DFCrypt(Now.ToString))
                        End If
                        Dim CurDat As Date
                        Dim HExp As String
                        CurDat = Now
                        HExp = DFCrypt(HostSettings("SQExpire"))
                        Dim CalDay As Long
                        CalDay = DateDiff(DateInterval.Day, CDate(HExp), CurDat)
                        If CalDay > 20 Then
                            ltFooter.Visible = True
                            ' Replaces the footer with this expiry text. The Exit Sub below then
                            ' skips the trial note appended at the end of the method.
                            ltFooter.Text = "<p class='Head'>The trial version of Interactive User Imports has expired</p><BR><BR>"
                            ltFooter.Text &= "<BR><B>Note: This is a trial version of <a href='http://www.modulevendor.example/Products/DNNModules/InteractiveUserImport/tabid/714/language/en-US/Default.aspx' target='_blank'>Interactive User Import.</a> To purchase the module you can visit <a href='http://www.modulevendor.example' target='_blank'>www.modulevendor.example</a> or view other <a href='http://www.modulevendor.example/default.aspx?TabID=367' target='_blank'>DotNetNuke Modules.</a><BR><BR> Have questions? Post them to our <a href='http://www.modulevendor.example/Products/ProductForums/tabid/727/view/topics/forumid/19/language/en-US/Default.aspx' target='_blank'>product forums for Interactive User Import.</a></B>"

                            Exit Sub
                        End If
                    Catch
                        ' On failure, this resets the portal SQExpire setting and a host DFExpire
                        ' setting to the current time, encoded with DFCrypt.
                        PortalSettings.UpdatePortalSetting(PortalId, "SQExpire", DFCrypt(Now.ToString))
                        Dim objHostSettings As New Entities.Host.HostSettingsController
                        objHostSettings.UpdateHostSetting("DFExpire", DFCrypt(Now.ToString))
                    End Try
                End If
            Catch exc As Exception    'Module failed to load
                ' Lets DotNetNuke report the load failure in the module's place. Execution then
                ' continues to the trial note below.
                ProcessModuleLoadException(Me, exc)
            End Try
            ' Reached only when no earlier Exit Sub ran. The &= appends the note after whatever
            ' footer text is already set, such as the footer template.
            If Invalid = True Then
                ltFooter.Visible = True
                ltFooter.Text &= "<BR><B>Note: This is a trial version of <a href='http://www.modulevendor.example/Products/DNNModules/StockQuote/tabid/373/language/en-US/Default.aspx' target='_blank'>Stock Quote Module.</a> To purchase the module you can visit <a href='http://www.modulevendor.example' target='_blank'>www.modulevendor.example</a> or view other <a href='http://www.modulevendor.example/default.aspx?TabID=367' target='_blank'>DotNetNuke Modules.</a><BR><BR> This message will appear within the trial version. Have questions? Post them to our <a href='http://www.modulevendor.example/Products/ProductForums/tabid/727/view/topics/forumid/27/language/en-US/Default.aspx' target='_blank'>product forums for Stock Quote Module.</a></B>"
            End If
        End Sub

        ''' <summary>
        ''' Both actions appear in the module menu only for signed-in users who can edit the module
        ''' or, when personalization is allowed, for any signed-in user. This matches the on-page
        ''' links. A missing AllowPersonalize setting counts as False.
        ''' </summary>
        Public ReadOnly Property ModuleActions() As Entities.Modules.Actions.ModuleActionCollection Implements Entities.Modules.IActionable.ModuleActions
            Get
                Dim AllowPersonalize As Boolean = False
                If Not Settings.Item("AllowPersonalize") Is Nothing Then
                    AllowPersonalize = Convert.ToBoolean(Settings.Item("AllowPersonalize"))
                End If

                Dim actions As New Entities.Modules.Actions.ModuleActionCollection
                ' Adds the action to the default edit control, with View access, shown under the
                ' visibility expression and not opened in a new window.
                actions.Add(GetNextActionID, Localization.GetString("AddContent.Action", LocalResourceFile), "AddContent.Action", "", "", EditUrl(), False, SecurityAccessLevel.View, (Request.IsAuthenticated And (IsEditable Or AllowPersonalize)), False)
                ' Adds the action to the manage control. It reuses the "AddContent.Action" key as
                ' its action type, with its own localized title.
                actions.Add(GetNextActionID, Localization.GetString("ManageSymbols.Action", LocalResourceFile), "AddContent.Action", "", "", EditUrl("Manage"), False, SecurityAccessLevel.View, (Request.IsAuthenticated And (IsEditable Or AllowPersonalize)), False)
                Return actions
            End Get
        End Property

        ''' <summary>
        ''' Builds the displayed text for one symbol row. Header, footer and separator items are
        ''' skipped because only Item and AlternatingItem are handled.
        ''' </summary>
        Private Sub rptSymbols_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptSymbols.ItemDataBound
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
                ' The item template must contain a Literal named ltSymbolText. The finished
                ' template, or the error text, is written into it.
                Dim ctrl As Literal = CType(e.Item.FindControl("ltSymbolText"), Literal)
                Try
                    ' * Start by retrieving the ticker template in order to populate it later on
                    Dim strStockSymbol As String = CType(DataBinder.Eval(e.Item.DataItem, "StockSymbol"), String)
                    ' The TickerTemplate setting is the raw HTML that holds the $(Token)
                    ' placeholders. A missing setting becomes an empty template.
                    Dim strTemplate As String = Convert.ToString(Me.Settings.Item("TickerTemplate"))

                    ' A new service proxy is created for each row, so a list of N symbols makes N
                    ' separate requests per bind.
                    Dim objWebService As New com.drarorio.www.YahooQuoteWebService
                    ' The host's ProxyServer and ProxyPort settings are used only when a server is
                    ' set. Port text that is not an integer throws, and the row then shows the
                    ' error message.
                    If Convert.ToString(PortalSettings.HostSettings("ProxyServer")) <> "" Then
                        objWebService.Proxy = New System.Net.WebProxy(Convert.ToString(PortalSettings.HostSettings("ProxyServer")), Convert.ToInt32(Convert.ToString(PortalSettings.HostSettings("ProxyPort"))))
                    End If
                    Dim strURL As String = Convert.ToString(Me.Settings("TickerServiceUrl"))
                    ' An empty TickerServiceUrl setting falls back to the built-in default
                    ' endpoint.
                    If strURL = "" Then
                        objWebService.Url = "http://www.quoteservice.example/DNN_stocksearch.asmx"
                    Else
                        objWebService.Url = strURL
                    End If
                    Dim strResult() As String
                    ' The result is a positional string array. Indices 0 to 15 below are read
                    ' without individual guards, so a shorter array makes the whole row show the
                    ' error message. From index 16 onward each field has its own guard, so a
                    ' missing field just leaves its token unreplaced.
                    strResult = objWebService.GetQuote(strStockSymbol)
                    ' * Replace any token with values obtained from the Web Service
                    Dim TempString As String
                    TempString = TrimQuotes(strResult(0))
                    ' String.Replace replaces every occurrence, so a token can be used more than
                    ' once in the template.
                    strTemplate = strTemplate.Replace("$(StockSymbol)", TempString)
                    TempString = TrimQuotes(strResult(1))
                    strTemplate = strTemplate.Replace("$(LastTradePrice)", TempString)
                    TempString = TrimQuotes(strResult(2))
                    strTemplate = strTemplate.Replace("$(LastTradeDate)", TempString)
                    TempString = TrimQuotes(strResult(3))
                    strTemplate = strTemplate.Replace("$(LastTradeTime)", TempString)
                    ' The "Price" style can add an up or down arrow image and a highlight class,
                    ' depending on the module settings.
                    TempString = FormatChanges(TrimQuotes(strResult(4)), "Price") '4 Change and Percent Change
                    strTemplate = strTemplate.Replace("$(PriceChange)", TempString)
                    ' This field gets an extra .Trim on the raw value before TrimQuotes.
                    TempString = TrimQuotes(strResult(5).Trim)
                    strTemplate = strTemplate.Replace("$(DayOpen)", TempString)
                    TempString = TrimQuotes(strResult(6))
                    strTemplate = strTemplate.Replace("$(DayHigh)", TempString)
                    TempString = TrimQuotes(strResult(7))
                    strTemplate = strTemplate.Replace("$(DayLow)", TempString)
                    TempString = TrimQuotes(strResult(8))
                    strTemplate = strTemplate.Replace("$(Volume)", TempString)
                    TempString = TrimQuotes(strResult(9))
                    '9 Market Cap
                    strTemplate = strTemplate.Replace("$(MarketCap)", TempString)
                    TempString = TrimQuotes(strResult(10))
                    strTemplate = strTemplate.Replace("$(PrevClose)", TempString)
                    ' The "Percent" style never adds an arrow image, and it wraps negative values
                    ' in parentheses.
                    TempString = FormatChanges(TrimQuotes(strResult(11)), "Percent") '11 Change and Percent Change
                    strTemplate = strTemplate.Replace("$(PercentChange)", TempString)
                    TempString = TrimQuotes(strResult(12))
                    strTemplate = strTemplate.Replace("$(52WeekRange)", TempString)
                    TempString = TrimQuotes(strResult(13))
                    strTemplate = strTemplate.Replace("$(EPS)", TempString)
                    TempString = TrimQuotes(strResult(14))
                    strTemplate = strTemplate.Replace("$(PE)", TempString)
                    TempString = TrimQuotes(strResult(15))
                    strTemplate = strTemplate.Replace("$(CompanyName)", TempString)
                    ' Bid and Ask share one guard. If index 16 is missing, the Ask and Mid tokens
                    ' are left unreplaced as well.
                    Try
                        TempString = TrimQuotes(strResult(16))
                        strTemplate = strTemplate.Replace("$(Bid)", TempString)
                        TempString = TrimQuotes(strResult(17))
                        strTemplate = strTemplate.Replace("$(Ask)", TempString)
                        Try
                            Dim AskBid As String = ""
                            ' Mid is the average of bid and ask, parsed with CDec in the current
                            ' culture. For example, a bid of 10.10 and an ask of 10.20 give 10.15.
                            ' If either value is not numeric, such as N/A, the $(Mid) token is
                            ' left as it is.
                            AskBid = (CDec(TrimQuotes(strResult(16))) + CDec(TrimQuotes(strResult(17)))) / 2
                            strTemplate = strTemplate.Replace("$(Mid)", AskBid)
                        Catch ex As Exception
                            ' When the query string has Debug=true, the exception text is written
                            ' straight into the response. A missing Debug value converts to False.
                            ' Other text that is not a boolean throws, and the enclosing empty
                            ' Catch absorbs that.
                            If Request.QueryString("Debug") Then
                                Response.Write(ex.Message.ToString + ex.StackTrace.ToString)
                            End If
                        End Try
                    Catch
                    End Try
                    ' From here on, each field is guarded on its own. A missing index or bad value
                    ' skips only that token, and the rest of the template is still filled.
                    Try
                        TempString = TrimQuotes(strResult(18)) 'STOCK EXCHANGE
                        strTemplate = strTemplate.Replace("$(StockExchange)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(19)) 'AVG. DAILY VOLUME
                        ' Tokens are matched exactly as written, including this spelling, so
                        ' templates must use the same text for the value to appear.
                        strTemplate = strTemplate.Replace("$(AvergeDailyVolumn)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(20))
                        strTemplate = strTemplate.Replace("$(AskSize)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(21))
                        strTemplate = strTemplate.Replace("$(AskRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(22))
                        strTemplate = strTemplate.Replace("$(BidRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        ' Combined change-and-percent values use the "Percent" style, so negative
                        ' values come out in parentheses.
                        TempString = FormatChanges(TrimQuotes(strResult(23)), "Percent")
                        strTemplate = strTemplate.Replace("$(ChangeAndPercentChange)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(24))
                        ' This token's spelling must also match the template exactly.
                        strTemplate = strTemplate.Replace("$(Comission)", TempString)
                    Catch
                    End Try
                    Try
                        ' Real-time change uses the "Price" style, which can include an arrow
                        ' image.
                        TempString = FormatChanges(TrimQuotes(strResult(25)), "Price") 'CHANGE REALTIME
                        strTemplate = strTemplate.Replace("$(ChangeRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        ' After-hours change uses the "Price" style as well.
                        TempString = FormatChanges(TrimQuotes(strResult(26)), "Price") 'CHANGE AF HRS REALTIME
                        strTemplate = strTemplate.Replace("$(ChangeAfterHoursRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(27)) 'DIVIDEND
                        strTemplate = strTemplate.Replace("$(Dividend)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(28))
                        strTemplate = strTemplate.Replace("$(TradeDate)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(29))
                        strTemplate = strTemplate.Replace("$(EarningsShare)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(30))
                        strTemplate = strTemplate.Replace("$(ErrorIndication)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(31))
                        strTemplate = strTemplate.Replace("$(EstimateCurrentYear)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(32))
                        strTemplate = strTemplate.Replace("$(EstimateNextYear)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(33))
                        strTemplate = strTemplate.Replace("$(EstimateNextQuarter)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(34))
                        strTemplate = strTemplate.Replace("$(AnnualizedGain)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(35))
                        strTemplate = strTemplate.Replace("$(HoldingsGain)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(36))
                        strTemplate = strTemplate.Replace("$(HoldingsGainPercentRT)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(37))
                        strTemplate = strTemplate.Replace("$(HoldingsGainRT)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(38))
                        strTemplate = strTemplate.Replace("$(HoldingsGainPercent)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(39))
                        strTemplate = strTemplate.Replace("$(52WeekLow)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(40))
                        strTemplate = strTemplate.Replace("$(52WeekHigh)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(41))
                        strTemplate = strTemplate.Replace("$(MoreInfo)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(42))
                        strTemplate = strTemplate.Replace("$(OrderBookRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(43))
                        strTemplate = strTemplate.Replace("$(MarketCapRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(44))
                        strTemplate = strTemplate.Replace("$(ChangeFrom52WeekLow)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(45))
                        strTemplate = strTemplate.Replace("$(PercentChangeFrom52WeekLow)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(46))
                        strTemplate = strTemplate.Replace("$(LastTradeRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(47))
                        strTemplate = strTemplate.Replace("$(ChangePercentRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(48))
                        strTemplate = strTemplate.Replace("$(LastTradeSize)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(49))
                        strTemplate = strTemplate.Replace("$(ChangeFrom52WeekHigh)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(50))
                        strTemplate = strTemplate.Replace("$(PercentChangeFrom52WeekHigh)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(51))
                        strTemplate = strTemplate.Replace("$(LastTradeWTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(52))
                        strTemplate = strTemplate.Replace("$(BookValue)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(53))
                        strTemplate = strTemplate.Replace("$(BidSize)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(54))
                        strTemplate = strTemplate.Replace("$(EBITDA)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(55))
                        strTemplate = strTemplate.Replace("$(HighLimit)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(56))
                        strTemplate = strTemplate.Replace("$(LowLimit)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(57))
                        strTemplate = strTemplate.Replace("$(DaysRange)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(58))
                        strTemplate = strTemplate.Replace("$(DaysRangeRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(59))
                        strTemplate = strTemplate.Replace("$(50DayMovingAverage)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(60))
                        strTemplate = strTemplate.Replace("$(200DayMovingAverage)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(61))
                        strTemplate = strTemplate.Replace("$(ChangeFrom200DayMovingAverage)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(62))
                        strTemplate = strTemplate.Replace("$(PercentChangeFrom200DayMovingAverage)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(63))
                        strTemplate = strTemplate.Replace("$(ChangeFrom50DayMovingAverage)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(64))
                        strTemplate = strTemplate.Replace("$(PercentChangeFrom50DayMovingAverage)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(65))
                        strTemplate = strTemplate.Replace("$(PricePaid)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(66))
                        ' The slash in the token is matched literally by String.Replace and needs
                        ' no escaping.
                        strTemplate = strTemplate.Replace("$(Price/Sales)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(67))
                        strTemplate = strTemplate.Replace("$(Price/Book)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(68))
                        strTemplate = strTemplate.Replace("$(DividendPayDate)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(69))
                        ' This token is matched exactly as spelled, like the others.
                        strTemplate = strTemplate.Replace("$(PERadioRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(70))
                        strTemplate = strTemplate.Replace("$(PEGRatio)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(71))
                        strTemplate = strTemplate.Replace("$(Price/EPSCurrentYearEstimate)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(72))
                        strTemplate = strTemplate.Replace("$(Price/EPSNextYearEstimate)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(73))
                        strTemplate = strTemplate.Replace("$(SharesOwned)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(74))
                        strTemplate = strTemplate.Replace("$(ShortRatio)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(75)) 'TRADELINKS
                        strTemplate = strTemplate.Replace("$(TradeLinks)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(76))
                        strTemplate = strTemplate.Replace("$(TickerTrend)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(77))
                        strTemplate = strTemplate.Replace("$(OneYearTargetPrice)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(78))
                        strTemplate = strTemplate.Replace("$(HoldingsValue)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(79))
                        strTemplate = strTemplate.Replace("$(HoldingsValueRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(80))
                        strTemplate = strTemplate.Replace("$(DaysValueChange)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(81))
                        strTemplate = strTemplate.Replace("$(DaysValueChangeRealTime)", TempString)
                    Catch
                    End Try
                    Try
                        TempString = TrimQuotes(strResult(82))
                        strTemplate = strTemplate.Replace("$(DividendYield)", TempString)
                    Catch
                    End Try
                    ' Only the field values were HTML-encoded. The template itself is placed in
                    ' the literal as raw HTML.
                    ctrl.Text = strTemplate
                Catch ex As Exception
                    ' Reached on any unguarded failure in this row, such as proxy setup, the
                    ' service call, or indices 0 to 15. Other rows are not affected. The exception
                    ' is logged only when the current user can edit the module.
                    ctrl.Text = "Exception occurred - Please check web service URL within settings."
                    If IsEditable Then LogException(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Formats the changes within the Symbol display.
        ''' </summary>
        ''' <param name="strValue">Price or percent change</param>
        ''' <param name="strField">Stock field to identify the parent field. Ie, Price or Percent</param>
        ''' <returns>Object</returns>
        ''' <remarks></remarks>
        Private Function FormatChanges(ByVal strValue As String, ByVal strField As String)
            ' Returns the value unchanged unless it starts with "+" or "-". Arrows come from the
            ' DisplayArrow setting and highlighting from the PosChange and NegChange classes.
            ' Highlighting also requires HighlightChanges to be exactly "True". For example,
            ' "-1.25" with the "Price" style, arrows on and a NegChange class of Neg gives the
            ' dn.gif image followed by a span with class Neg. "-0.8%" with the "Percent" style and
            ' no highlighting gives (-0.8%).
            Dim blnHighlightNegChange As Boolean
            Dim strPosClass As String = Nothing
            Dim strNegClass As String = Nothing
            Dim blnHighlightPosChange As Boolean

            '# Define the string to check for change
            Dim strCheck As String = Left(strValue, 1)
            '# Allow displaying arrow images that show if stock is going up or down
            Dim blnAllowArrowImage As Boolean
            If Not Settings.Item("DisplayArrow") Is Nothing Then
                ' A missing DisplayArrow setting leaves arrows off.
                blnAllowArrowImage = Convert.ToBoolean(Settings.Item("DisplayArrow"))
            End If

            '# Determine whether to highlight positive changes
            If Not Settings.Item("PosChange") Is Nothing Then
                ' Both conditions are needed: the PosChange class setting must exist, and
                ' HighlightChanges must be the exact text "True". Any other text, such as "true",
                ' turns highlighting off.
                If CType(Me.Settings.Item("HighlightChanges"), String) = "True" Then
                    blnHighlightPosChange = True
                    strPosClass = Settings.Item("PosChange").ToString
                Else
                    blnHighlightPosChange = False
                End If
            Else
                blnHighlightPosChange = False
            End If
            '# Determine whether to highlight negative changes
            If Not Settings.Item("NegChange") Is Nothing Then
                ' Negative highlighting follows the same two-part rule as positive highlighting,
                ' using the NegChange setting for the class.
                If CType(Me.Settings.Item("HighlightChanges"), String) = "True" Then
                    blnHighlightNegChange = True
                    strNegClass = Settings.Item("NegChange").ToString
                Else
                    blnHighlightNegChange = False
                End If
            Else
                blnHighlightNegChange = False
            End If

            ' Under "+", an arrow image is added only for the "Price" style. Under "-", "Percent"
            ' values are wrapped in parentheses whether or not they are highlighted.
            Select Case strCheck
                Case "+"
                    If blnAllowArrowImage AndAlso blnHighlightPosChange = True AndAlso strField = "Price" Then
                        ' The image path is formed by joining the control's
                        ' TemplateSourceDirectory and up.gif with a backslash.
                        Return "<img src=""" & Me.TemplateSourceDirectory & "\up.gif""><span class=""" & strPosClass & """>" & strValue & "</span>"
                    ElseIf blnAllowArrowImage AndAlso blnHighlightPosChange = True AndAlso strField <> "Price" Then
                        Return "<span class=""" & strPosClass & """>" & strValue & "</span>"
                    ElseIf blnAllowArrowImage AndAlso blnHighlightPosChange = False AndAlso strField = "Price" Then
                        Return "<img src=""" & Me.TemplateSourceDirectory & "\up.gif"">" & strValue
                    ElseIf blnAllowArrowImage AndAlso blnHighlightPosChange = False AndAlso strField <> "Price" Then
                        ' With arrows on but no highlighting, a positive "Percent" value gets no
                        ' decoration at all.
                        Return strValue
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightPosChange = True AndAlso strField = "Price" Then
                        Return "<span class=""" & strPosClass & """>" & strValue & "</span>"
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightPosChange = True AndAlso strField <> "Price" Then
                        Return "<span class=""" & strPosClass & """>" & strValue & "</span>"
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightPosChange = False AndAlso strField = "Price" Then
                        Return strValue
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightPosChange = False AndAlso strField <> "Price" Then
                        Return strValue
                    Else
                        Return strValue
                    End If
                Case "-"
                    If blnAllowArrowImage AndAlso blnHighlightNegChange = True AndAlso strField = "Price" Then
                        ' This mirrors the positive case, using dn.gif and the NegChange class.
                        Return "<img src=""" & Me.TemplateSourceDirectory & "\dn.gif""><span class=""" & strNegClass & """>" & strValue & "</span>"
                    ElseIf blnAllowArrowImage AndAlso blnHighlightNegChange = True AndAlso strField <> "Price" Then
                        Return "<span class=""" & strNegClass & """>(" & strValue & ")</span>"
                    ElseIf blnAllowArrowImage AndAlso blnHighlightNegChange = False AndAlso strField = "Price" Then
                        Return "<img src=""" & Me.TemplateSourceDirectory & "\dn.gif"">" & strValue
                    ElseIf blnAllowArrowImage AndAlso blnHighlightNegChange = False AndAlso strField <> "Price" Then
                        ' Without highlighting, a negative "Percent" value only gains the
                        ' surrounding parentheses.
                        Return "(" & strValue & ")"
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightNegChange = True AndAlso strField = "Price" Then
                        Return "<span class=""" & strNegClass & """>" & strValue & "</span>"
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightNegChange = True AndAlso strField <> "Price" Then
                        Return "<span class=""" & strNegClass & """>(" & strValue & ")</span>"
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightNegChange = False AndAlso strField = "Price" Then
                        Return strValue
                    ElseIf blnAllowArrowImage = False AndAlso blnHighlightNegChange = False AndAlso strField <> "Price" Then
                        Return "(" & strValue & ")"
                    Else
                        Return strValue
                    End If
                Case Else
                    ' Values such as N/A, an unsigned number, or an empty string are returned
                    ' exactly as received.
                    Return strValue
            End Select

        End Function

    End Class
End Namespace
