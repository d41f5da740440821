' Edits the ticker's per-tab-module settings on the DotNetNuke settings page: header, content and
' footer templates, service URL, AllowPersonalize, change highlighting and arrow display.
' LoadSettings copies stored values into the controls only on the first request, so user edits
' survive postbacks. Page_Load relocalises the labels on every request, and
' chkHighlightChanges_CheckedChanged shows or hides pnlCssClass on postbacks. Saving goes through
' ProcessUpdateSettings, reached both from the framework's UpdateSettings and from the control's
' own cmdUpdateSettings link. That method writes all nine keys as strings and then redirects back
' to the page.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Entities

Namespace ElriLio.DNN.Modules.StockTicker
''' <summary>
''' Keys read in LoadSettings and written in ProcessUpdateSettings must match exactly, since both go
''' through the tab-module settings for this TabModuleID.
''' </summary>
Public MustInherit Class Settings
    Inherits Entities.Modules.ModuleSettingsBase


#Region " Controls "

    ''' <summary>
    ''' teContent, teHeader and teFooter hold the templates stored under TickerTemplate,
    ''' TickerHeaderTemplate and TickerFooterTemplate.
    ''' </summary>
    Protected WithEvents teContent As DotNetNuke.UI.UserControls.TextEditor


    Protected WithEvents teFooter As DotNetNuke.UI.UserControls.TextEditor

    Protected WithEvents lblAvailableSymbols As System.Web.UI.WebControls.Label


    ''' <summary>
    ''' Saved as "True" or "False" under AllowPersonalize.
    ''' </summary>
    Protected WithEvents chkAllowPersonalize As System.Web.UI.WebControls.CheckBox

    Protected WithEvents txtNegChange As WebControls.TextBox
    Protected WithEvents lblNegChange As WebControls.Label
    Protected WithEvents txtPosChange As WebControls.TextBox
    Protected WithEvents lblPosChange As WebControls.Label
    ''' <summary>
    ''' Its visibility follows chkHighlightChanges: LoadSettings sets it from the stored value, and
    ''' the CheckedChanged handler sets it on postbacks.
    ''' </summary>
    Protected WithEvents pnlCssClass As WebControls.Panel
    Protected WithEvents chkHighlightChanges As WebControls.CheckBox
    Protected WithEvents cmdUpdateSettings As WebControls.LinkButton



    Protected WithEvents hypExtendedTokens As System.Web.UI.WebControls.HyperLink

    Protected WithEvents chkDisplayArrow As WebControls.CheckBox

    Protected WithEvents teHeader As DotNetNuke.UI.UserControls.TextEditor

    Protected WithEvents hypContentTemplates As System.Web.UI.WebControls.HyperLink

    ''' <summary>
    ''' Holds TickerServiceUrl. Its row RowURL is shown only when the query string has Debug=True,
    ''' yet the text is saved on every update either way.
    ''' </summary>
    Protected WithEvents txtUrl As WebControls.TextBox

    Protected WithEvents rqUrl As WebControls.RequiredFieldValidator
    Protected WithEvents RowURL As HtmlControls.HtmlTableRow

    Private designerPlaceholderDeclaration As System.Object

#End Region


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' LoadSettings loads the settings from the Database and displays them
    ''' </summary>
    ''' <history>
    ''' 	9/28/2004	Moved Ticker data to new Common table
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub LoadSettings()

        Try

            ' Filling only on the first request keeps what the user typed when a postback, such as
            ' the CheckedChanged one, reloads the control.
            If Not (Page.IsPostBack) Then

                ' A missing key falls back to an unchecked box or empty text; Convert.ToBoolean
                ' reads back the "True"/"False" strings that ProcessUpdateSettings stores.
                If Not (TabModuleSettings("AllowPersonalize") Is Nothing) Then
                    chkAllowPersonalize.Checked = Convert.ToBoolean(TabModuleSettings("AllowPersonalize"))
                Else
                    chkAllowPersonalize.Checked = False
                End If

                If Not (TabModuleSettings("TickerHeaderTemplate") Is Nothing) Then
                    teHeader.Text = Convert.ToString(TabModuleSettings("TickerHeaderTemplate"))
                Else
                    teHeader.Text = ""
                End If

                If Not (TabModuleSettings("TickerTemplate") Is Nothing) Then
                    teContent.Text = Convert.ToString(TabModuleSettings("TickerTemplate"))
                Else
                    teContent.Text = ""
                End If

                If Not (TabModuleSettings("TickerFooterTemplate") Is Nothing) Then
                    teFooter.Text = Convert.ToString(TabModuleSettings("TickerFooterTemplate"))
                Else
                    teFooter.Text = ""
                End If

                If Not (TabModuleSettings("TickerServiceUrl") Is Nothing) Then
                    txtUrl.Text = Convert.ToString(TabModuleSettings("TickerServiceUrl"))
                Else
                    ' With no stored URL, a default pointing to ElriLioStockSearch.asmx in the
                    ' module's folder is built from the current request.
                    If Request.ApplicationPath = "/" Then
                        txtUrl.Text = "http://" & Globals.GetDomainName(Request) & ModulePath & "ElriLioStockSearch.asmx"
                    Else
                        ' Under a virtual directory every occurrence of ApplicationPath is removed
                        ' from ModulePath before appending. For example, with ApplicationPath
                        ' "/portal" and ModulePath "/portal/DesktopModules/StockTicker/", the
                        ' appended part becomes "/DesktopModules/StockTicker/".
                        txtUrl.Text = "http://" & Globals.GetDomainName(Request) & Replace(ModulePath, Request.ApplicationPath, "") & "ElriLioStockSearch.asmx"
                    End If

                End If

                ' A missing Debug key compares as an empty string, so the row stays hidden; any
                ' exception here also hides it instead of reaching the outer handler.
                Try
                    If Request.QueryString("Debug") = "True" Then
                        Me.RowURL.Visible = True
                    Else
                        Me.RowURL.Visible = False
                    End If
                Catch

                    Me.RowURL.Visible = False

                End Try


                ' pnlCssClass visibility is set only when the key exists; otherwise the panel
                ' keeps whatever visibility the markup gives it.
                If Not (TabModuleSettings("HighlightChanges") Is Nothing) Then
                    chkHighlightChanges.Checked = Convert.ToBoolean(TabModuleSettings("HighlightChanges"))
                    If Convert.ToBoolean(TabModuleSettings("HighlightChanges")) Then
                        pnlCssClass.Visible = True
                    Else
                        pnlCssClass.Visible = False
                    End If
                Else
                    chkHighlightChanges.Checked = False
                End If

                If Not (TabModuleSettings("PosChange") Is Nothing) Then
                    txtPosChange.Text = Convert.ToString(TabModuleSettings("PosChange"))
                Else
                    txtPosChange.Text = ""
                End If

                If Not (TabModuleSettings("NegChange") Is Nothing) Then
                    txtNegChange.Text = Convert.ToString(TabModuleSettings("NegChange"))
                Else
                    txtNegChange.Text = ""
                End If

                If Not (TabModuleSettings("DisplayArrow") Is Nothing) Then
                    chkDisplayArrow.Checked = Convert.ToBoolean(TabModuleSettings("DisplayArrow"))
                Else
                    chkDisplayArrow.Checked = False
                End If


            End If

        Catch ex As Exception

            ' Load failures go to the framework's module exception handler rather than propagating
            ' to the page.
            ProcessModuleLoadException(Me, ex)

        End Try

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' UpdateSettings saves the modified settings to the Database
    ''' </summary>
    ''' <history>
    ''' 	9/28/2004	Created
    '''     7/30/2005   Added Ticker ServiceUrl
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub UpdateSettings()

        ' Framework entry point; it shares the save path with cmdUpdateSettings_Click.
        Call ProcessUpdateSettings()

    End Sub

    Private Sub ProcessUpdateSettings()

        Try

            Dim objModules As New DotNetNuke.Entities.Modules.ModuleController

            ' Booleans are stored with ToString, giving "True" or "False", the form that
            ' LoadSettings converts back.
            objModules.UpdateTabModuleSetting(TabModuleID, "AllowPersonalize", chkAllowPersonalize.Checked.ToString)
            objModules.UpdateTabModuleSetting(TabModuleID, "TickerHeaderTemplate", teHeader.Text)
            objModules.UpdateTabModuleSetting(TabModuleID, "TickerTemplate", teContent.Text)
            objModules.UpdateTabModuleSetting(TabModuleID, "TickerFooterTemplate", teFooter.Text)
            ' Saved even while RowURL is hidden, so the loaded or default URL is written back
            ' unchanged.
            objModules.UpdateTabModuleSetting(TabModuleID, "TickerServiceUrl", Me.txtUrl.Text)
            objModules.UpdateTabModuleSetting(TabModuleID, "HighlightChanges", chkHighlightChanges.Checked.ToString)
            objModules.UpdateTabModuleSetting(TabModuleID, "PosChange", txtPosChange.Text)
            objModules.UpdateTabModuleSetting(TabModuleID, "NegChange", txtNegChange.Text)
            objModules.UpdateTabModuleSetting(TabModuleID, "DisplayArrow", chkDisplayArrow.Checked.ToString)

            ' With endResponse set to True the request ends after redirecting to the current
            ' page's URL, so nothing after this line runs on success.
            Response.Redirect(Globals.NavigateURL(), True)

        Catch ex As Exception

            ProcessModuleLoadException(Me, ex)

        End Try

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#Region " Event Handlers "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Page_Init runs when the control is initialized
    ''' </summary>
    ''' <history>
    ''' 	9/28/2004	Moved Ticker data to new Common table
    ''' </history>
    ''' <history>
    '''		7/30/2005	Added ServiceUrl
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' chkHighlightChanges_CheckedChanged is used JUST to redraw the page to account for the 
    ''' additional Positive and Negative change textboxes.  This happens since the setting of
    ''' chkHighlightChanges are stored within the modulesettings and can be retrieved for the 
    ''' Settings.ascx
    ''' </summary>
    ''' <history>
    ''' 	7/17/2005	Created
    '''     7/30/2005   Added ServiceUrl
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub chkHighlightChanges_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkHighlightChanges.CheckedChanged
        ' Runs on the postback raised by the checkbox, when LoadSettings fills nothing. It is
        ' therefore the step that makes pnlCssClass match the new checked state.
        Me.lblPosChange.Text = DotNetNuke.Services.Localization.Localization.GetString("lblPosChange.Text", Me.LocalResourceFile)
        Me.lblNegChange.Text = DotNetNuke.Services.Localization.Localization.GetString("lblNegChange.Text", Me.LocalResourceFile)
        Me.pnlCssClass.Visible = chkHighlightChanges.Checked
    End Sub


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Page_Load runs when the control is loaded
    ''' </summary>
    ''' <history>
    ''' 	9/28/2004	Moved Ticker data to new Common table
    '''     7/17/2005   Added Localization
    '''     7/30/2005   Added ServiceUrl
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every request, postbacks included, reading each text from LocalResourceFile by
        ' key.
        Me.chkHighlightChanges.Text = DotNetNuke.Services.Localization.Localization.GetString("chkHighlightChanges.Text", Me.LocalResourceFile)
        Me.chkDisplayArrow.Text = DotNetNuke.Services.Localization.Localization.GetString("chkDisplayArrow.Text", Me.LocalResourceFile)
        Me.lblPosChange.Text = DotNetNuke.Services.Localization.Localization.GetString("lblPosChange.Text", Me.LocalResourceFile)
        Me.lblNegChange.Text = DotNetNuke.Services.Localization.Localization.GetString("lblNegChange.Text", Me.LocalResourceFile)
    End Sub

    ''' <summary>
    ''' Saves straight from the control's own link; like UpdateSettings, it ends with the redirect.
    ''' </summary>
    Private Sub cmdUpdateSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateSettings.Click

        Call ProcessUpdateSettings()

    End Sub

#End Region

End Class

End Namespace
