' Provides the add, edit and delete form for one stock symbol row of a module instance. Page_Load
' enforces access, parses the ItemId request parameter into the itemId field on every request and,
' on the first request, fills the form from the stored row. Because ASP.NET runs Page_Load before
' click handlers, cmdUpdate_Click and cmdDelete_Click rely on itemId already being set. They
' reload the row, repeat the editor-or-owner check, and then save or delete through
' StockTickerController before redirecting back to the module's page.
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services


Namespace ElriLio.DNN.Modules.StockTicker

  Public MustInherit Class StockTickerEdit
    Inherits Entities.Modules.PortalModuleBase

    Protected WithEvents cmdUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdCancel As System.Web.UI.WebControls.LinkButton
    Protected WithEvents cmdDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtSymbol As System.Web.UI.WebControls.TextBox
    Protected WithEvents rqSymbol As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtSortOrder As System.Web.UI.WebControls.TextBox
    Protected WithEvents rqSortOrder As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rvSortOrder As System.Web.UI.WebControls.RangeValidator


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

    ''' <summary>
    ''' Null.NullInteger means a new symbol is being added. Any other value identifies an existing
    ''' row and is passed to Get, Update and Delete.
    ''' </summary>
    Private itemId As Integer

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Dim objStockTickers As New Business.StockTickerController
            Dim objStockTicker As New Business.StockTickerInfo

            ' Anonymous users are sent away. Signed-in users without edit rights may stay only
            ' when the module's AllowPersonalize setting exists and converts to True, which lets
            ' them keep personal symbols.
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


            If Not Request.Params("ItemId") Is Nothing Then
                ' A non-numeric ItemId makes Int32.Parse throw, and the Catch below handles it.
                itemId = Int32.Parse(Request.Params("ItemId"))
            Else
                itemId = Null.NullInteger
            End If

            If Not Page.IsPostBack Then
                ' Returning false from the client-side confirm cancels the postback, so
                ' cmdDelete_Click never runs if the user declines.
                cmdDelete.Attributes.Add("onClick", "javascript:return confirm('" & Localization.Localization.GetString("DeleteItem") & "');")
                If Not Null.IsNull(itemId) Then
                    objStockTicker = objStockTickers.Get(itemId, Me.ModuleId)
                    If Not objStockTicker Is Nothing Then
                        ' Non-editors may open only rows whose stored UserId equals their own, the
                        ' value stamped by cmdUpdate_Click when they saved the row.
                        If (Not IsEditable And Not objStockTicker.UserId = UserId) Then
                            Response.Redirect(NavigateURL())
                        End If
                        txtSymbol.Text = objStockTicker.StockSymbol
                        txtSortOrder.Text = objStockTicker.SortOrder.ToString()
                        ' The delete button is shown only once an existing row has been loaded, so
                        ' a new-item form offers no delete.
                        cmdDelete.Visible = True
                    Else
                        'invalid item id
                        Response.Redirect(NavigateURL(), True)
                    End If
                End If
            End If

        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub


    Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        Try
            If Page.IsValid Then

                Dim objStockTickers As New Business.StockTickerController
                ' The row is fetched again on postback, so the ownership check below uses stored
                ' data rather than anything in the form.
                Dim objStockTicker As Business.StockTickerInfo = objStockTickers.Get(itemId, Me.ModuleId)
                If objStockTicker Is Nothing Then
                    objStockTicker = New Business.StockTickerInfo
                    ' When no stored row is found, CBO.InitializeObject gives the new object's
                    ' properties their null defaults before the form values are copied in.
                    objStockTicker = CType(CBO.InitializeObject(objStockTicker, GetType(Business.StockTickerInfo)), Business.StockTickerInfo)
                ElseIf (Not IsEditable And Not objStockTicker.UserId = UserId) Then
                    Response.Redirect(NavigateURL(), True)
                End If
                objStockTicker.ItemId = itemId
                objStockTicker.ModuleId = Me.ModuleId
                objStockTicker.PortalId = Me.PortalId
                objStockTicker.StockSymbol = txtSymbol.Text
                ' This parse runs only after Page.IsValid passes, which is where the required and
                ' range validators on the sort order field are enforced.
                objStockTicker.SortOrder = Int32.Parse(txtSortOrder.Text)
                objStockTicker.LastUpdated = DateTime.Now
                If IsEditable Then
                    objStockTicker.UserId = Null.NullInteger
                Else
                    objStockTicker.UserId = UserId
                End If

                ' Add or Update is chosen by whether itemId is null, not by whether Get found a
                ' row.
                If Null.IsNull(itemId) Then
                    objStockTickers.Add(objStockTicker)
                Else
                    objStockTickers.Update(objStockTicker)
                End If

                ' Redirect back to the portal home page
                Response.Redirect(NavigateURL(), True)

            End If
        Catch exc As Exception
            ' Errors are passed to DNN's module exception handler instead of escaping the control.
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Try
            Response.Redirect(NavigateURL(), True)
        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Try
            ' The delete happens only when the row exists and the caller is an editor or its
            ' owner. Otherwise nothing is deleted and the user is still redirected.
            If Not Null.IsNull(itemId) Then
                Dim objStockTickers As New Business.StockTickerController
                Dim objStockTicker As Business.StockTickerInfo = objStockTickers.Get(itemId, Me.ModuleId)
                If Not objStockTicker Is Nothing Then
                    If IsEditable Or objStockTicker.UserId = UserId Then
                        objStockTickers.Delete(itemId)
                    End If
                End If
            End If
            Response.Redirect(NavigateURL(), True)
        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

  End Class

End Namespace
