' Stand-in for the blog-publishing host that loads the provider: its IPublishable contract, the types that
' cross it and the services that it offers its providers, which keep what they are given in memory.
Imports System.Text.RegularExpressions
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

Namespace ITCrossing
    Public Interface IPublishable
        Enum RecentItemsRequestType
            Posts
        End Enum
        ReadOnly Property SettingsUserControlPath() As String
        ReadOnly Property ProviderKey() As String
        ReadOnly Property LocalizationFilePath() As String
        ReadOnly Property AttachmentUploadPath() As String
        ReadOnly Property ImageUploadPath() As String
        ReadOnly Property ManifestFilePath() As String
        Function GetItem(ByVal itemId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal itemType As Item.ItemType) As Item
        Function GetModulesForUser(ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal providerKey As String) As ModuleInfoStruct()
        Function GetRecentItems(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal numberofItems As Integer, ByVal requestType As RecentItemsRequestType, ByVal providerKey As String) As Item()
        Function DeleteItem(ByVal itemId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal itemType As Item.ItemType) As Boolean
        Function EditItem(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal item As Item) As Boolean
        Function NewItem(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal item As Item) As String
        Function GetCategories(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings) As ItemCategoryInfo()
        Function GetItemCategories(ByVal itemId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings) As ItemCategory()
        Function NewCategory(ByVal moduleLevelId As String, ByVal category As NewItemCategory, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings) As Integer
        Function SetItemCategories(ByVal itemId As String, ByVal itemCategories() As ItemCategory, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings) As Boolean
    End Interface

    ' The provider uses Item.ItemType both as this enum and as an assignable member of Item. VB compiles
    ' that only with the enum declared in a base class and a Shared property of that name in Item.
    Public Class ItemBase
        Public Enum ItemType
            Page
        End Enum
    End Class

    Public Class Item
        Inherits ItemBase
        Public Shared Shadows Property ItemType As ItemBase.ItemType
        Public Property ItemId As String
        Public Property Title As String
        Public Property Summary As String
        Public Property Content As String
        Public Property Link As String
        Public Property Permalink As String
        Public Property AuthorId As String
        Public Property StyleId As String
        Public Property Publish As Boolean
        Public Property StyleDetectionPost As Boolean
        Public Property DateCreated As Date
        Public Property Categories As String()
    End Class

    Public Class ItemCategoryInfo
        Public Property CategoryId As Integer
        Public Property ParentId As Integer
        Public Property CategoryName As String
        Public Property Description As String
        Public Property HtmlUrl As String
        Public Property RssUrl As String
    End Class

    Public Class ItemCategory
        Public Property CategoryId As String
        Public Property CategoryName As String
        Public Property IsPrimary As Boolean
    End Class

    Public Class NewItemCategory
    End Class

    Public Structure ModuleInfoStruct
        Public Property ModuleLevelId As String
        Public Property ModuleName As String
    End Structure

    Public Class MetaPostServices
        ' The images of each saved item, by provider key and item id.
        Public Shared ItemImages As New Hashtable

        Public Shared Function GetFriendlyNameFromModuleDefinition(ByVal strDefinitionName As String) As String
            Dim objModule As ModuleInfo = ModuleController.Modules.Find(Function(m) m.DefinitionName = strDefinitionName)
            If objModule Is Nothing Then Return Nothing
            Return objModule.FriendlyName
        End Function

        Public Shared Function GetProviderAttachmentUploadPath(ByVal strProviderKey As String) As String
            Return "MetaPost/" & strProviderKey & "/Attachments/"
        End Function

        Public Shared Function GetProviderImageUploadPath(ByVal strProviderKey As String) As String
            Return "MetaPost/" & strProviderKey & "/Images/"
        End Function

        Public Shared Function GetModulesForUser(ByVal strProviderKey As String, ByVal intUserID As Integer, ByVal intPortalID As Integer) As ModuleInfoStruct()
            Return ModuleController.Modules.Where(Function(m) m.PortalID = intPortalID AndAlso m.FriendlyName = strProviderKey) _
                .Select(Function(m) New ModuleInfoStruct With {.ModuleLevelId = m.TabModuleID.ToString, .ModuleName = m.ModuleTitle}).ToArray()
        End Function

        Public Shared Function GetModuleIdByTabModuleId(ByVal intTabModuleID As Integer) As Integer
            Return ModuleController.Modules.Find(Function(m) m.TabModuleID = intTabModuleID).ModuleID
        End Function

        Public Shared Function GetImageListFromItem(ByVal objItem As Item) As List(Of String)
            Return Regex.Matches(objItem.Content, "<img[^>]*\ssrc=""([^""]*)""", RegexOptions.IgnoreCase).Select(Function(m) m.Groups(1).Value).ToList()
        End Function

        Public Shared Sub SaveItemImages(ByVal intItemID As Integer, ByVal objImages As List(Of String), ByVal strProviderKey As String, ByVal objPortalSettings As PortalSettings, ByVal intUserID As Integer)
            ItemImages(strProviderKey & "/" & intItemID) = objImages
        End Sub
    End Class
End Namespace
