' Lists a module's stock symbols in a grid, with an add link and a per-row edit link, both leading
' to the edit control. Page_Load applies the same access rule as the edit form. Editors then see
' every row for the module and portal, while personalizing users get ListByModulesForUser for
' their UserId. The grid is bound only on the first request, and during DataBind the ItemDataBound
' handler builds each row's edit link from its ItemId.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services


Namespace ElriLio.DNN.Modules.StockTicker

  Public MustInherit Class StockTickerManage
    Inherits Entities.Modules.PortalModuleBase

    Protected WithEvents dgSymbols As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lnkAddNew As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblAllSymbols As System.Web.UI.WebControls.Label
    Protected WithEvents lnkReturn As System.Web.UI.WebControls.HyperLink

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' This is the same rule as the edit form: sign-in is required, plus either edit rights
            ' or an AllowPersonalize setting that converts to True.
            If Not Request.IsAuthenticated Then
                Response.Redirect(NavigateURL())
            ElseIf Not IsEditable Then
                Dim bAllowPersonalize As Boolean = False
                If Not Settings("AllowPersonalize") Is Nothing Then
                    bAllowPersonalize = Convert.ToBoolean(Settings("AllowPersonalize"))
                End If
                If Not bAllowPersonalize Then
                    Response.Redirect(NavigateURL())
                End If
            End If

            Dim objStockTickers As New Business.StockTickerController
            Dim arrStockTickers As ArrayList
            ' On postback the grid is not re-bound, so no list call is made and no edit links are
            ' rebuilt.
            If Not Page.IsPostBack Then
                If IsEditable Then
                    arrStockTickers = objStockTickers.ListByModules(Me.ModuleId, Me.PortalId)
                Else
                    arrStockTickers = objStockTickers.ListByModulesForUser(Me.ModuleId, Me.PortalId, Me.UserId)
                End If
                dgSymbols.DataSource = arrStockTickers
                dgSymbols.DataBind()
            End If

            ' EditUrl() carries no itemId, so the edit control receives no ItemId parameter and
            ' treats the request as adding a new symbol.
            Me.lnkAddNew.NavigateUrl = EditUrl()
            Me.lnkAddNew.Visible = True
            Me.lnkReturn.NavigateUrl = NavigateURL()

        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Private Sub dgSymbols_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSymbols.ItemDataBound
        ' Header, footer and separator rows have no data item, so only item and alternating rows
        ' get a link.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' The "{0}" format turns the bound row's ItemId into the string EditUrl needs.
            Dim strItemId As String = DataBinder.Eval(e.Item.DataItem, "ItemId", "{0}")
            Dim lnkEdit As HyperLink = CType(e.Item.FindControl("lnkEdit"), HyperLink)
            ' The "itemId" key becomes the request parameter that StockTickerEdit's Page_Load
            ' reads back as ItemId.
            lnkEdit.NavigateUrl = EditUrl("itemId", strItemId)
        End If
    End Sub

  End Class

End Namespace
