' Stand-in for the DotNetNuke portal framework (a host program no registry serves): the module base
' classes, module actions, and host, portal, module and tab-module settings kept in App_Data.
Imports System.Xml

Namespace DotNetNuke.Entities

    ' Every stored setting, in App_Data/Settings.xml, by scope ("host", "portal0", "module1", ...).
    Friend Module SettingsStore

        Private ReadOnly Gate As New Object

        Private ReadOnly Property FilePath() As String
            Get
                Return IO.Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "Settings.xml")
            End Get
        End Property

        Private Function Load() As XmlDocument
            Dim doc As New XmlDocument
            If IO.File.Exists(FilePath) Then doc.Load(FilePath) Else doc.AppendChild(doc.CreateElement("settings"))
            Return doc
        End Function

        Public Function GetSettings(ByVal scope As String) As Hashtable
            Dim settings As New Hashtable
            SyncLock Gate
                For Each node As XmlElement In Load().DocumentElement.ChildNodes
                    If node.GetAttribute("scope") = scope Then settings(node.GetAttribute("key")) = node.GetAttribute("value")
                Next
            End SyncLock
            Return settings
        End Function

        Public Sub UpdateSetting(ByVal scope As String, ByVal key As String, ByVal value As String)
            SyncLock Gate
                Dim doc As XmlDocument = Load()
                Dim found As XmlElement = Nothing
                For Each node As XmlElement In doc.DocumentElement.ChildNodes
                    If node.GetAttribute("scope") = scope And node.GetAttribute("key") = key Then found = node
                Next
                If found Is Nothing Then
                    found = doc.CreateElement("setting")
                    found.SetAttribute("scope", scope)
                    found.SetAttribute("key", key)
                    doc.DocumentElement.AppendChild(found)
                End If
                found.SetAttribute("value", value)
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath))
                doc.Save(FilePath)
            End SyncLock
        End Sub

        ' A stable id for each user name: the first sign-in of a name takes the next free id.
        Public Function GetUserId(ByVal userName As String) As Integer
            SyncLock Gate
                Dim users As Hashtable = GetSettings("users")
                If users.ContainsKey(userName) Then Return CInt(users(userName))
                UpdateSetting("users", userName, CStr(users.Count + 1))
                Return users.Count + 1
            End SyncLock
        End Function

    End Module

End Namespace

Namespace DotNetNuke.Entities.Host

    Public Class HostSettingsController
        Public Sub UpdateHostSetting(ByVal settingName As String, ByVal settingValue As String)
            SettingsStore.UpdateSetting("host", settingName, settingValue)
        End Sub
    End Class

End Namespace

Namespace DotNetNuke.Entities.Portals

    Public Class PortalAliasInfo
        Public Property HTTPAlias As String
    End Class

    Public Class PortalSettings

        Public Property PortalId As Integer
        Public Property PortalAlias As New PortalAliasInfo

        Public Shared ReadOnly Property HostSettings() As Hashtable
            Get
                Return Common.Globals.HostSettings
            End Get
        End Property

        Public Shared Sub UpdatePortalSetting(ByVal portalID As Integer, ByVal settingName As String, ByVal settingValue As String)
            SettingsStore.UpdateSetting("portal" & portalID, settingName, settingValue)
        End Sub

    End Class

End Namespace

Namespace DotNetNuke.Entities.Modules

    Public Interface IActionable
        ReadOnly Property ModuleActions() As Actions.ModuleActionCollection
    End Interface

    Public Class ModuleController

        Public Sub UpdateModuleSetting(ByVal moduleId As Integer, ByVal settingName As String, ByVal settingValue As String)
            SettingsStore.UpdateSetting("module" & moduleId, settingName, settingValue)
        End Sub

        Public Sub UpdateTabModuleSetting(ByVal tabModuleId As Integer, ByVal settingName As String, ByVal settingValue As String)
            SettingsStore.UpdateSetting("tabmodule" & tabModuleId, settingName, settingValue)
        End Sub

    End Class

    ' The base of the module's controls; the host page sets the placement's ids.
    Public Class PortalModuleBase
        Inherits UserControl

        Private _nextActionId As Integer = -1

        Public Property ModuleId As Integer
        Public Property TabId As Integer
        Public Property TabModuleId As Integer

        ''' <summary>
        ''' This stub always gives portal 0, unlike DotNetNuke, which takes the id from the current
        ''' portal.
        ''' </summary>
        Public ReadOnly Property PortalId() As Integer
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property PortalSettings() As Portals.PortalSettings
            Get
                Dim objSettings As New Portals.PortalSettings
                objSettings.PortalId = PortalId
                objSettings.PortalAlias.HTTPAlias = Common.Globals.GetDomainName(Request)
                Return objSettings
            End Get
        End Property

        ' The signed-in user's id, or -1 for an anonymous visitor.
        Public ReadOnly Property UserId() As Integer
            Get
                If Not Request.IsAuthenticated Then Return Common.Utilities.Null.NullInteger
                Return SettingsStore.GetUserId(Page.User.Identity.Name)
            End Get
        End Property

        ''' <summary>
        ''' This stub grants editing only to the user named admin. DotNetNuke checks the module's
        ''' edit permissions.
        ''' </summary>
        Public ReadOnly Property IsEditable() As Boolean
            Get
                Return Request.IsAuthenticated AndAlso Page.User.Identity.Name = "admin"
            End Get
        End Property

        ' The module's settings, overridden by those of this placement.
        Public ReadOnly Property Settings() As Hashtable
            Get
                Dim merged As Hashtable = SettingsStore.GetSettings("module" & ModuleId)
                For Each entry As DictionaryEntry In SettingsStore.GetSettings("tabmodule" & TabModuleId)
                    merged(entry.Key) = entry.Value
                Next
                Return merged
            End Get
        End Property

        Public ReadOnly Property LocalResourceFile() As String
            Get
                Return TemplateSourceDirectory & "/App_LocalResources/" & VirtualPathUtility.GetFileName(AppRelativeVirtualPath)
            End Get
        End Property

        Public ReadOnly Property ModulePath() As String
            Get
                Return TemplateSourceDirectory & "/"
            End Get
        End Property

        Public Function GetNextActionID() As Integer
            _nextActionId += 1
            Return _nextActionId
        End Function

        Public Function EditUrl() As String
            Return EditUrl("Edit")
        End Function

        Public Function EditUrl(ByVal controlKey As String) As String
            Return Common.Globals.NavigateURL(TabId, Nothing, controlKey)
        End Function

        Public Function EditUrl(ByVal keyName As String, ByVal keyValue As String) As String
            Return EditUrl("Edit") & "&" & HttpUtility.UrlEncode(keyName) & "=" & HttpUtility.UrlEncode(keyValue)
        End Function

    End Class

    Public Class ModuleSettingsBase
        Inherits PortalModuleBase

        Public ReadOnly Property TabModuleSettings() As Hashtable
            Get
                Return SettingsStore.GetSettings("tabmodule" & TabModuleId)
            End Get
        End Property

        Public Overridable Sub LoadSettings()
        End Sub

        Public Overridable Sub UpdateSettings()
        End Sub

    End Class

End Namespace

Namespace DotNetNuke.Entities.Modules.Actions

    Public Class ModuleAction
        Public Property Title As String
        Public Property Url As String
        Public Property Visible As Boolean
    End Class

    Public Class ModuleActionCollection
        Inherits CollectionBase

        ''' <summary>
        ''' This stub keeps only the title, url and visible arguments. The id, command, icon,
        ''' security level and new-window flag are dropped, whereas DotNetNuke stores them on the
        ''' action.
        ''' </summary>
        Public Function Add(ByVal iD As Integer, ByVal title As String, ByVal cmdName As String, ByVal cmdArg As String, ByVal icon As String, ByVal url As String, ByVal useActionEvent As Boolean, ByVal secure As Security.SecurityAccessLevel, ByVal visible As Boolean, ByVal newWindow As Boolean) As ModuleAction
            Dim action As New ModuleAction With {.Title = title, .Url = url, .Visible = visible}
            List.Add(action)
            Return action
        End Function

    End Class

End Namespace

Namespace DotNetNuke.Security

    Public Enum SecurityAccessLevel
        View = 0
    End Enum

End Namespace

Namespace DotNetNuke.UI.UserControls

    ' A plain multi-line text box in place of the rich text editor.
    Public Class TextEditor
        Inherits TextBox

        Public Sub New()
            TextMode = TextBoxMode.MultiLine
            Rows = 6
            Columns = 60
        End Sub

    End Class

End Namespace
