' Stand-in for the CMS that hosts the provider: its users, portals, tabs, modules, roles, upload folder,
' cache and mail server, all held in memory. The mail server keeps each message instead of sending it.
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Namespace DotNetNuke.Entities.Users
    Public Class UserInfo
        Public Property UserID As Integer
        Public Property PortalID As Integer
        Public Property Email As String
        Public Property Roles As String() = {}
    End Class

    Public Class UserController
        Public Shared Users As New List(Of UserInfo)
    End Class
End Namespace

Namespace DotNetNuke.Entities.Tabs
    Public Class TabInfo
        Public Property TabID As Integer
    End Class
End Namespace

Namespace DotNetNuke.Entities.Portals
    Public Class PortalSettings
        Public Property PortalID As Integer
        Public Property HomeDirectory As String
        Public Property PortalAlias As String
        Public Property ActiveTab As Tabs.TabInfo
    End Class
End Namespace

Namespace DotNetNuke.Entities.Modules
    ' A module as it stands on one tab; a module on two tabs has two of these with one ModuleID.
    Public Class ModuleInfo
        Public Property PortalID As Integer
        Public Property ModuleID As Integer
        Public Property TabModuleID As Integer
        Public Property TabID As Integer
        Public Property ModuleTitle As String
        Public Property DefinitionName As String
        Public Property FriendlyName As String
        Public Property Settings As New Hashtable
    End Class

    Public Class ModuleController
        Public Shared Modules As New List(Of ModuleInfo)

        Public Function GetModuleSettings(ByVal ModuleId As Integer) As Hashtable
            ' An unknown module id throws NullReferenceException here, where DotNetNuke reads the
            ' module's settings and gives an empty Hashtable.
            Return Modules.Find(Function(m) m.ModuleID = ModuleId).Settings
        End Function

        Public Function GetModuleTabs(ByVal ModuleId As Integer) As ArrayList
            Return New ArrayList(Modules.FindAll(Function(m) m.ModuleID = ModuleId))
        End Function
    End Class
End Namespace

Namespace DotNetNuke.Security.Roles
    Public Class RoleInfo
        Public Property PortalID As Integer
        Public Property RoleID As Integer
        Public Property RoleName As String
    End Class

    Public Class RoleController
        Public Shared Roles As New List(Of RoleInfo)

        Public Function GetPortalRoles(ByVal PortalId As Integer) As ArrayList
            Return New ArrayList(Roles.FindAll(Function(r) r.PortalID = PortalId))
        End Function
    End Class
End Namespace

Namespace DotNetNuke.Common
    Public Module Globals
        ' Points each relative src in the html into the portal's upload directory.
        Public Function ManageUploadDirectory(ByVal strHTML As String, ByVal strUploadDirectory As String) As String
            Return Regex.Replace(If(strHTML, ""), "src=""(?!/|\w+:)", "src=""" & strUploadDirectory, RegexOptions.IgnoreCase)
        End Function
    End Module
End Namespace

Namespace DotNetNuke.Common.Utilities
    Public Class DataCache
        ''' <summary>
        ''' Entries stay until this table is cleared, whereas DotNetNuke's DataCache sits on a cache
        ''' that can expire or drop them.
        ''' </summary>
        Public Shared Cache As New Hashtable

        Public Shared Function GetCache(ByVal CacheKey As String) As Object
            Return Cache(CacheKey)
        End Function

        Public Shared Sub SetCache(ByVal CacheKey As String, ByVal objObject As Object)
            Cache(CacheKey) = objObject
        End Sub
    End Class
End Namespace

Namespace DotNetNuke.Services.Mail
    Public Class Mail
        Public Shared Messages As New List(Of MailMessage)
        Public Shared Event MailSent(ByVal objMessage As MailMessage)

        Public Shared Sub SendMail(ByVal MailFrom As String, ByVal MailTo As String, ByVal Subject As String, ByVal Body As String)
            Dim objMessage As New MailMessage(MailFrom, MailTo, Subject, Body) With {.IsBodyHtml = True}
            Messages.Add(objMessage)
            RaiseEvent MailSent(objMessage)
        End Sub
    End Class
End Namespace
