' Stand-in for the DotNetNuke portal framework (a host program no registry serves): the provider
' factory, and the host page that loads the module's controls, signs users in and shows actions.
Imports System.Configuration
Imports System.Web.Security
Imports DotNetNuke.Entities.Modules

Namespace DotNetNuke.Framework

    Public Class Reflection

        ' Creates namespace.<class named by the appSettings key providerType> from the assembly.
        Public Shared Function CreateObject(ByVal providerType As String, ByVal objectNamespace As String, ByVal assemblyName As String) As Object
            ' This stub takes the class name from appSettings. DotNetNuke reads the default
            ' provider from its own provider configuration section.
            Dim className As String = ConfigurationManager.AppSettings(providerType)
            Return Activator.CreateInstance(Type.GetType(objectNamespace & "." & className & ", " & assemblyName, True))
        End Function

    End Class

    ' The host page: one portal (0), one page (1), one placement of the module (module 1, tab module 1).
    Public Class DefaultPage
        Inherits System.Web.UI.Page

        Protected WithEvents txtUserName As TextBox
        Protected WithEvents cmdSignIn As LinkButton
        Protected WithEvents cmdSignOut As LinkButton
        Protected WithEvents lblUser As Label
        Protected WithEvents phActions As PlaceHolder
        Protected WithEvents phModule As PlaceHolder
        Protected WithEvents cmdUpdate As LinkButton

        Private Const ModuleFolder As String = "~/desktopmodules/Stock Quotes/"
        Private objModule As PortalModuleBase

        Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
            Dim file As String
            Select Case Request.QueryString("ctl")
                Case "Edit" : file = "StockTickerEdit.ascx"
                Case "Manage" : file = "StockTickerManage.ascx"
                Case "Module" : file = "Settings.ascx"
                Case Else : file = "StockTicker.ascx"
            End Select
            objModule = CType(LoadControl(ModuleFolder & file), PortalModuleBase)
            objModule.ID = "ctr1"
            objModule.ModuleId = 1
            objModule.TabId = 1
            objModule.TabModuleId = 1
            phModule.Controls.Add(objModule)
            ' The settings page is the portal's own admin page: only the editor opens it.
            If TypeOf objModule Is ModuleSettingsBase And Not objModule.IsEditable Then Response.Redirect(Common.Globals.NavigateURL(), True)
            cmdUpdate.Visible = TypeOf objModule Is ModuleSettingsBase
        End Sub

        Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
            lblUser.Text = If(Request.IsAuthenticated, HttpUtility.HtmlEncode(User.Identity.Name), "")
            cmdSignOut.Visible = Request.IsAuthenticated
            If TypeOf objModule Is ModuleSettingsBase Then CType(objModule, ModuleSettingsBase).LoadSettings()
            If TypeOf objModule Is IActionable Then
                For Each action As Actions.ModuleAction In CType(objModule, IActionable).ModuleActions
                    If action.Visible Then
                        Dim link As New HyperLink
                        link.Text = action.Title
                        link.NavigateUrl = action.Url
                        phActions.Controls.Add(link)
                        phActions.Controls.Add(New LiteralControl(" "))
                    End If
                Next
            End If
        End Sub

        Private Sub cmdSignIn_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSignIn.Click
            If txtUserName.Text.Trim() <> "" Then FormsAuthentication.SetAuthCookie(txtUserName.Text.Trim(), False)
            Response.Redirect(Request.RawUrl, True)
        End Sub

        Private Sub cmdSignOut_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSignOut.Click
            FormsAuthentication.SignOut()
            Response.Redirect(Request.RawUrl, True)
        End Sub

        Private Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdUpdate.Click
            CType(objModule, ModuleSettingsBase).UpdateSettings()
        End Sub

    End Class

End Namespace
