' The small site that the example host runs on, and that each test sets up afresh: portal 0, its writer and
' members, a newsletter module and a news module on their tabs.
Imports CYVANIX.HTMLNewsletter
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Tabs
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security.Roles
Imports ITCrossing

Public Module Site
    ''' <summary>
    ''' The ids are strings because the provider takes module-level ids as strings. 71 is the
    ''' newsletter module 370 on tab 55, and 72 is the news module 380 on tab 56.
    ''' </summary>
    Public Const NewsletterTabModuleID As String = "71"
    Public Const NewsTabModuleID As String = "72"
    ''' <summary>
    ''' The same Writer object is added to Users in Setup, so the user passed to the provider is
    ''' also the one found in the user list. Writer is the only member of Administrators.
    ''' </summary>
    Public ReadOnly Writer As New UserInfo With {.UserID = 1, .Email = "writer@example.org", .Roles = {"Administrators"}}
    ''' <summary>
    ''' ActiveTab 55 is the newsletter's tab, and PortalAlias is the host name that the tests expect
    ''' in absolute links.
    ''' </summary>
    Public ReadOnly Portal As New PortalSettings With {.PortalID = 0, .HomeDirectory = "/Portals/0/", .PortalAlias = "news.example.org", .ActiveTab = New TabInfo With {.TabID = 55}}

    Public Sub Setup()
        ' Clearing every shared collection gives each Setup the same start. The id counters are
        ' not reset, so ids keep growing across Setup calls, and callers must use the ids returned
        ' to them.
        ModuleController.Modules.Clear()
        RoleController.Roles.Clear()
        UserController.Users.Clear()
        NewsletterController.Newsletters.Clear()
        NewsletterCategoryController.Categories.Clear()
        metaPostVentrianNewsArticleProvider.Articles.Clear()
        DotNetNuke.Services.Mail.Mail.Messages.Clear()
        DotNetNuke.Common.Utilities.DataCache.Cache.Clear()
        ' FromEmail is read as the sender address when the newsletter stub mails. Only this module
        ' has settings.
        ModuleController.Modules.Add(New ModuleInfo With {.ModuleID = 370, .TabModuleID = 71, .TabID = 55, .ModuleTitle = "Newsletter", .DefinitionName = "HTML Newsletter", .FriendlyName = "HTML Newsletter", .Settings = New Hashtable From {{"FromEmail", "newsletter@example.org"}}})
        ModuleController.Modules.Add(New ModuleInfo With {.ModuleID = 380, .TabModuleID = 72, .TabID = 56, .ModuleTitle = "News", .DefinitionName = "News Articles", .FriendlyName = "News Articles"})
        ' News categories are keyed by the module id 380, not the tab-module id 72. Their ids are
        ' their places in the list: 1 Events, 2 Offers.
        metaPostVentrianNewsArticleProvider.Categories(380) = {"Events", "Offers"}
        ' Role ids 0 and 1 become category ids 500000000 and 500000001 through RoleToCategoryID.
        RoleController.Roles.Add(New RoleInfo With {.RoleID = 0, .RoleName = "Administrators"})
        RoleController.Roles.Add(New RoleInfo With {.RoleID = 1, .RoleName = "Subscribers"})
        UserController.Users.Add(Writer)
        ' PortalID is left at 0 for every user, matching portal 0. cy has no role, so mail to
        ' Subscribers reaches only ann and bob.
        UserController.Users.Add(New UserInfo With {.UserID = 2, .Email = "ann@example.org", .Roles = {"Subscribers"}})
        UserController.Users.Add(New UserInfo With {.UserID = 3, .Email = "bob@example.org", .Roles = {"Subscribers"}})
        UserController.Users.Add(New UserInfo With {.UserID = 4, .Email = "cy@example.org"})
    End Sub
End Module
