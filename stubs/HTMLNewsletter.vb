' Stand-in for the HTML newsletter module that the provider writes into: its newsletters, their categories
' and its sending, held in memory as the module's tables would hold them.
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security.Roles
Imports DotNetNuke.Services.Mail

Namespace CYVANIX.HTMLNewsletter
    ' The category numbers. Roles lie halfway between CategoryEmail and CategoryNewsArticles, so that any
    ' role id falls between them; a news module's category is its tab-module id * CategoryNAMultiplier +
    ' CategoryNewsArticles, and a news category's is that plus its own id, read from the last three digits.
    Public Class NewsletterBase
        Public ReadOnly CategoryEmail As Integer = 1
        Public ReadOnly CategoryYourself As Integer = 2
        Public ReadOnly CategoryRoles As Integer = 3
        Public ReadOnly CategoryNewsArticles As Integer = 1000000000
        Public ReadOnly CategoryNAMultiplier As Integer = 1000
        Private ReadOnly intRoleOffset As Integer = 500000000

        Public Function RoleToCategoryID(ByVal RoleID As Integer) As Integer
            Return RoleID + intRoleOffset
        End Function

        Public Function CategoryIDToRole(ByVal CategoryID As Integer) As Integer
            Return CategoryID - intRoleOffset
        End Function
    End Class

    Public Class NewsletterInfo
        Public Property NewsletterID As Integer
        Public Property ModuleID As Integer
        Public Property NewsletterUserID As Integer
        Public Property NewsletterDesc As String
        Public Property NewsletterSummary As String
        Public Property NewsletterBody As String
        Public Property NewsletterAttachment As String
        Public Property NewsletterRoleSent As Integer
        Public Property Published As Boolean
        Public Property DateCreated As Date
        Public Property ArticleID As Integer
        Public Property ArticleModuleID As Integer
    End Class

    Public Class NewsletterController
        Public Shared Newsletters As New List(Of NewsletterInfo)
        Friend Shared intLastID As Integer

        Public Function GetNewsletterbyID(ByVal NewsletterID As Integer) As NewsletterInfo
            Return Newsletters.Find(Function(n) n.NewsletterID = NewsletterID)
        End Function

        ' Newest first: ids are given out in the order the newsletters are written.
        Public Function GetNewslettersForEdit(ByVal ModuleID As Integer) As ArrayList
            Return New ArrayList(Newsletters.Where(Function(n) n.ModuleID = ModuleID).OrderByDescending(Function(n) n.NewsletterID).ToList())
        End Function

        Public Sub UpdateNewsletter(ByVal NewsletterID As Integer, ByVal NewsletterSummary As String, ByVal NewsletterBody As String, ByVal NewsletterDesc As String, ByVal NewsletterAttachment As String, ByVal NewsletterRoleSent As Integer, ByVal UserID As Integer, ByVal Email As String, ByVal ModuleID As Integer, ByVal ArticleID As Integer, ByVal ArticleModuleID As Integer, ByVal Published As Boolean)
            With GetNewsletterbyID(NewsletterID)
                .NewsletterSummary = NewsletterSummary
                .NewsletterBody = NewsletterBody
                .NewsletterDesc = NewsletterDesc
                .NewsletterAttachment = NewsletterAttachment
                .NewsletterRoleSent = NewsletterRoleSent
                .NewsletterUserID = UserID
                .ModuleID = ModuleID
                .ArticleID = ArticleID
                .ArticleModuleID = ArticleModuleID
                .Published = Published
            End With
        End Sub
    End Class

    Public Class NewsletterCategoryInfo
        Public Property NewsletterID As Integer
        Public Property CategoryID As Integer
    End Class

    Public Class NewsletterCategoryController
        Public Shared Categories As New List(Of NewsletterCategoryInfo)

        Public Function GetNewsletterCategorysByNewsletterID(ByVal NewsletterID As Integer) As ArrayList
            Return New ArrayList(Categories.FindAll(Function(c) c.NewsletterID = NewsletterID))
        End Function

        Public Sub AddNewsletterCategory(ByVal NewsletterID As Integer, ByVal CategoryID As Integer)
            DeleteNewsletterCategory(NewsletterID, CategoryID)
            Categories.Add(New NewsletterCategoryInfo With {.NewsletterID = NewsletterID, .CategoryID = CategoryID})
        End Sub

        Public Sub DeleteNewsletterCategory(ByVal NewsletterID As Integer, ByVal CategoryID As Integer)
            Categories.RemoveAll(Function(c) c.NewsletterID = NewsletterID AndAlso c.CategoryID = CategoryID)
        End Sub
    End Class

    Public Class HTMLNewsletterEdit
        Private objController As New NewsletterController
        Private objCategoryController As New NewsletterCategoryController
        Private oNLBase As New NewsletterBase

        Public Function AddNewsletter(ByVal NewsletterSummary As String, ByVal NewsletterBody As String, ByVal NewsletterDesc As String, ByVal UserID As Integer, ByVal ModuleID As Integer, ByVal ArticleID As Integer, ByVal ArticleModuleID As Integer, ByVal Published As Boolean, ByVal Settings As Hashtable) As Integer
            NewsletterController.intLastID += 1
            NewsletterController.Newsletters.Add(New NewsletterInfo With {.NewsletterID = NewsletterController.intLastID, .DateCreated = Now})
            UpdateNewsletter(NewsletterController.intLastID, NewsletterSummary, NewsletterBody, NewsletterDesc, UserID, ModuleID, ArticleID, ArticleModuleID, Published, Settings)
            Return NewsletterController.intLastID
        End Function

        Public Sub UpdateNewsletter(ByVal NewsletterID As Integer, ByVal NewsletterSummary As String, ByVal NewsletterBody As String, ByVal NewsletterDesc As String, ByVal UserID As Integer, ByVal ModuleID As Integer, ByVal ArticleID As Integer, ByVal ArticleModuleID As Integer, ByVal Published As Boolean, ByVal Settings As Hashtable)
            With objController.GetNewsletterbyID(NewsletterID)
                objController.UpdateNewsletter(NewsletterID, NewsletterSummary, NewsletterBody, NewsletterDesc, .NewsletterAttachment, .NewsletterRoleSent, UserID, "", ModuleID, ArticleID, ArticleModuleID, Published)
            End With
        End Sub

        Public Sub DeleteNewsletter(ByVal NewsletterID As Integer)
            NewsletterController.Newsletters.RemoveAll(Function(n) n.NewsletterID = NewsletterID)
            NewsletterCategoryController.Categories.RemoveAll(Function(c) c.NewsletterID = NewsletterID)
        End Sub

        Public Function GetDomainURL(ByVal objPortalSettings As PortalSettings) As String
            Return objPortalSettings.PortalAlias
        End Function

        ' Each send records its category for the newsletter, so that the newsletter's categories are those set.
        Public Sub SendNewsletterYourself(ByVal UserID As Integer, ByVal Email As String, ByVal NewsletterID As Integer)
            Dim objNewsletter As NewsletterInfo = objController.GetNewsletterbyID(NewsletterID)
            objCategoryController.AddNewsletterCategory(NewsletterID, oNLBase.CategoryYourself)
            Send(New ModuleController().GetModuleSettings(objNewsletter.ModuleID), Email, objNewsletter)
        End Sub

        ' A draft is mailed to no role.
        Public Function SendNewsletterRole(ByVal Settings As Hashtable, ByVal objPortalSettings As PortalSettings, ByVal RoleID As Integer, ByVal NewsletterID As Integer, ByVal Published As Boolean) As Boolean
            objCategoryController.AddNewsletterCategory(NewsletterID, oNLBase.RoleToCategoryID(RoleID))
            Dim objRole As RoleInfo = RoleController.Roles.Find(Function(r) r.RoleID = RoleID AndAlso r.PortalID = objPortalSettings.PortalID)
            If Not Published OrElse objRole Is Nothing Then Return False
            Dim objNewsletter As NewsletterInfo = objController.GetNewsletterbyID(NewsletterID)
            Dim blnSent As Boolean = False
            For Each objUser As UserInfo In UserController.Users
                If objUser.PortalID = objPortalSettings.PortalID AndAlso objUser.Roles.Contains(objRole.RoleName) Then
                    Send(Settings, objUser.Email, objNewsletter)
                    blnSent = True
                End If
            Next
            Return blnSent
        End Function

        Public Sub SetVentrianCategory(ByVal NewsletterID As Integer, ByVal CategoryID As Integer)
            objCategoryController.AddNewsletterCategory(NewsletterID, CategoryID)
        End Sub

        Private Sub Send(ByVal Settings As Hashtable, ByVal Email As String, ByVal objNewsletter As NewsletterInfo)
            Mail.SendMail(Settings("FromEmail"), Email, objNewsletter.NewsletterDesc, objNewsletter.NewsletterBody)
        End Sub
    End Class
End Namespace
