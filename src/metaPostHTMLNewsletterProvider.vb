Imports System.Web


Public Class metaPostHTMLNewsletterProvider
    Implements IPublishable

    ''' <summary>
    ''' Display name of the "send to yourself" category, used both when building the tree and when
    ''' it is matched by name.
    ''' </summary>
    Private strYourself As String = "Yourself"
    ''' <summary>
    ''' Supplies the numeric category bases (email, yourself, roles, news articles), the module
    ''' multiplier, and the role/category ID conversions that every category method relies on.
    ''' </summary>
    Private oNLBase As New CYVANIX.HTMLNewsletter.NewsletterBase

    Public ReadOnly Property SettingsUserControlPath() As String Implements ITCrossing.IPublishable.SettingsUserControlPath
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The key identifies this provider to the shared services; the upload paths and SaveItemImages
    ''' all derive from it.
    ''' </summary>
    Public ReadOnly Property ProviderKey() As String Implements ITCrossing.IPublishable.ProviderKey
        Get
            Return MetaPostServices.GetFriendlyNameFromModuleDefinition("HTML Newsletter")
        End Get
    End Property

    Public ReadOnly Property LocalizationFilePath() As String Implements ITCrossing.IPublishable.LocalizationFilePath
        Get
            Return "/DesktopModules/HTMLNewsLetter/App_LocalResources/metaPostProvider"
        End Get
    End Property

    Public ReadOnly Property AttachmentUploadPath() As String Implements IPublishable.AttachmentUploadPath
        Get
            Return MetaPostServices.GetProviderAttachmentUploadPath(Me.ProviderKey)
        End Get
    End Property

    Public ReadOnly Property ImageUploadPath() As String Implements IPublishable.ImageUploadPath
        Get
            Return MetaPostServices.GetProviderImageUploadPath(Me.ProviderKey)
        End Get
    End Property

    Public ReadOnly Property ManifestFilePath() As String Implements IPublishable.ManifestFilePath
        Get
            Return "/DesktopModules/HTMLNewsLetter/Providers/HTMLNewsletter.metaPostProvider/Manifests/wlwHTMLNewsletter.xml"
        End Get
    End Property

    ''' <summary>
    ''' CType throws if itemId is not numeric; a missing newsletter yields Nothing rather than an
    ''' item.
    ''' </summary>
    Public Function GetItem(ByVal itemId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByVal itemType As Item.ItemType) As Item Implements IPublishable.GetItem
        Dim objNewsletterController As New CYVANIX.HTMLNewsletter.NewsletterController
        Dim objNewsletter As CYVANIX.HTMLNewsletter.NewsletterInfo
        objNewsletter = objNewsletterController.GetNewsletterbyID(CType(itemId, Integer))
        If objNewsletter Is Nothing Then Return Nothing
        Return CreateItem(objNewsletter, portalSettings)
    End Function
    Public Function GetModulesForUser(ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByVal providerKey As String) As ModuleInfoStruct() Implements IPublishable.GetModulesForUser
        Return MetaPostServices.GetModulesForUser(providerKey, userInfo.UserID, portalSettings.PortalID)
    End Function

    ''' <summary>
    ''' The list comes from the module behind the tab module ID the client sent. Entries whose
    ''' ModuleID is nonzero are added until the count passes numberofItems. Because NLCount starts
    ''' at 1 and is tested after each add, a request for 3 returns at most 3, but a request for 0
    ''' still returns the first entry.
    ''' </summary>
    Public Function GetRecentItems(ByVal moduleLevelId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByVal numberofItems As Integer, ByVal requestType As IPublishable.RecentItemsRequestType, ByVal providerKey As String) As Item() Implements IPublishable.GetRecentItems
        Dim nlItems As New ArrayList
        Dim objNLC As New CYVANIX.HTMLNewsletter.NewsletterController
        Dim objNL As ArrayList = objNLC.GetNewslettersForEdit(MetaPostServices.GetModuleIdByTabModuleId(moduleLevelId))

        Dim NLCount As Integer = 1
        For Each objNewsletter As CYVANIX.HTMLNewsletter.NewsletterInfo In objNL
            If objNewsletter.ModuleID Then
                nlItems.Add(CreateItem(objNewsletter, portalSettings))
                NLCount = NLCount + 1
                If NLCount > numberofItems Then Exit For
            End If
        Next

        Return nlItems.ToArray(GetType(Item))
    End Function

    ''' <summary>
    ''' Any linked news article is deleted before the newsletter, since the newsletter row holds the
    ''' only reference to it. The article provider's result is ignored, and True is returned
    ''' whenever the newsletter existed.
    ''' </summary>
    Public Function DeleteItem(ByVal itemId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings, ByVal itemType As Item.ItemType) As Boolean Implements IPublishable.DeleteItem
        Dim objNewsletterController As New CYVANIX.HTMLNewsletter.NewsletterController
        Dim objNewsletter As CYVANIX.HTMLNewsletter.NewsletterInfo
        objNewsletter = objNewsletterController.GetNewsletterbyID(CType(itemId, Integer))
        If objNewsletter Is Nothing Then Return False
        If objNewsletter.ArticleID > 0 Then
            Dim mpvn As New metaPostVentrianNewsArticleProvider
            mpvn.DeleteItem(objNewsletter.ArticleID.ToString, userInfo, portalSettings, itemType)
        End If
        Dim objNewsletterEdit As New CYVANIX.HTMLNewsletter.HTMLNewsletterEdit
        objNewsletterEdit.DeleteNewsletter(CType(itemId, Integer))

        Return True
    End Function

    ''' <summary>
    ''' The order matters here. The image list and item.ItemId are read before CreateNewsArticle,
    ''' because that call overwrites item.ItemId and item.Categories on the same object. From then
    ''' on, the newsletter is addressed only through objNLInfo.NewsletterID.
    ''' </summary>
    Public Function EditItem(ByVal moduleLevelId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings, ByVal item As ITCrossing.Item) As Boolean Implements IPublishable.EditItem
        Dim imageList As System.Collections.Generic.List(Of String) = MetaPostServices.GetImageListFromItem(item)
        Dim controller As New CYVANIX.HTMLNewsletter.NewsletterController
        Dim objNLInfo As CYVANIX.HTMLNewsletter.NewsletterInfo = controller.GetNewsletterbyID(item.ItemId)
        If objNLInfo Is Nothing Then Return False
        Dim objNLEdit As New CYVANIX.HTMLNewsletter.HTMLNewsletterEdit
        Dim NewContent As String = AddHref(item.Content, portalsettings)
        Dim strModuleName As String = ""
        ' A non-empty module name tells CreateNewsArticle to edit the existing article in that
        ' module. An empty one makes it create a new article if an article category was chosen.
        If objNLInfo.ArticleModuleID > 0 Then strModuleName = GetModuleTitle(objNLInfo.ArticleModuleID)
        Dim objNAInfo As metaPostHTMLNewsletterProvider.NAArticleInfo = CreateNewsArticle(strModuleName, objNLInfo.ArticleID, item, userInfo, portalsettings)
        Dim moduleController As New DotNetNuke.Entities.Modules.ModuleController
        Dim objModuleSettings As Hashtable = moduleController.GetModuleSettings(objNLInfo.ModuleID)
        ' The article IDs come from CreateNewsArticle; both are 0 when no article category was
        ' selected, which unlinks the newsletter from any article.
        objNLEdit.UpdateNewsletter(objNLInfo.NewsletterID, item.Summary, DotNetNuke.Common.Globals.ManageUploadDirectory(NewContent, portalsettings.HomeDirectory), item.Title, userInfo.UserID, objNLInfo.ModuleID, objNAInfo.ArticleID, objNAInfo.ArticleModuleID, item.Publish, objModuleSettings)
        MetaPostServices.SaveItemImages(objNLInfo.NewsletterID, imageList, Me.ProviderKey, portalsettings, userInfo.UserID)

        Return True
    End Function

    ''' <summary>
    ''' Like EditItem, the newsletter is stored only after the article step so that the new
    ''' article's IDs can be saved with it. The new integer ID is returned as a string, and images
    ''' are saved under that ID.
    ''' </summary>
    Public Function NewItem(ByVal moduleLevelId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings, ByVal item As ITCrossing.Item) As String Implements IPublishable.NewItem
        Dim imageList As System.Collections.Generic.List(Of String) = MetaPostServices.GetImageListFromItem(item)
        Dim newID As Integer = -1

        Dim objNLEdit As New CYVANIX.HTMLNewsletter.HTMLNewsletterEdit
        Dim intModuleID As Integer = MetaPostServices.GetModuleIdByTabModuleId(moduleLevelId)

        Dim NewContent As String = AddHref(item.Content, portalsettings)
        ' Passing an empty module name and article ID 0 means an article is created only if the
        ' item's categories include a news article category.
        Dim objNAInfo As metaPostHTMLNewsletterProvider.NAArticleInfo = CreateNewsArticle("", 0, item, userInfo, portalsettings)
        Dim moduleController As New DotNetNuke.Entities.Modules.ModuleController
        Dim objModuleSettings As Hashtable = moduleController.GetModuleSettings(intModuleID)
        newID = objNLEdit.AddNewsletter(item.Summary, DotNetNuke.Common.Globals.ManageUploadDirectory(NewContent, portalsettings.HomeDirectory), item.Title, userInfo.UserID, intModuleID, objNAInfo.ArticleID, objNAInfo.ArticleModuleID, item.Publish, objModuleSettings)
        MetaPostServices.SaveItemImages(newID, imageList, Me.ProviderKey, portalsettings, userInfo.UserID)
        Return newID
    End Function

    ''' <summary>
    ''' The tree has parent 0 for the roots. "Email To" is a root with "Yourself" and "Roles" under
    ''' it, and each portal role sits under Roles. Second root "Publish To" is built only when the
    ''' article provider reports a key.
    ''' </summary>
    Public Function GetCategories(ByVal moduleLevelId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings) As ITCrossing.ItemCategoryInfo() Implements IPublishable.GetCategories
        Dim objRC As New DotNetNuke.Security.Roles.RoleController
        Dim objRoles As ArrayList = objRC.GetPortalRoles(portalsettings.PortalID)
        Dim objCategories As New ArrayList
        Dim intCategoryID As Integer = oNLBase.CategoryEmail
        Dim intNACategoryRoot As Integer
        objCategories.Add(CreateCategory(intCategoryID, "Email To", 0))
        ' intNACategoryRoot is reused below as the parent of whichever node's children are being
        ' added.
        intNACategoryRoot = intCategoryID
        objCategories.Add(CreateCategory(oNLBase.CategoryYourself, strYourself, intNACategoryRoot))
        objCategories.Add(CreateCategory(oNLBase.CategoryRoles, "Roles", intNACategoryRoot))

        For Each objRole As DotNetNuke.Security.Roles.RoleInfo In objRoles
            intCategoryID = oNLBase.RoleToCategoryID(objRole.RoleID)
            objCategories.Add(CreateCategory(intCategoryID, objRole.RoleName, oNLBase.CategoryRoles))
        Next


        ' Each article module becomes a node numbered by NAModToCategory. Each of its categories
        ' gets that node's ID plus the article category ID, so one number identifies both the
        ' module and the category.
        Dim mpvn As New metaPostVentrianNewsArticleProvider
        Dim strCatProvider As String = mpvn.ProviderKey
        If strCatProvider IsNot Nothing Then

            intCategoryID = oNLBase.CategoryNewsArticles
            objCategories.Add(CreateCategory(oNLBase.CategoryNewsArticles, "Publish To", 0))
            Try
                Dim modules() As ModuleInfoStruct = mpvn.GetModulesForUser(userInfo, portalsettings, mpvn.ProviderKey)
                For Each mod1 As ModuleInfoStruct In modules
                    Dim intNewsModuleID As Integer = MetaPostServices.GetModuleIdByTabModuleId(mod1.ModuleLevelId)
                    Dim strModuleName As String = GetModuleTitle(intNewsModuleID)
                    intCategoryID = NAModToCategory(mod1.ModuleLevelId)
                    intNACategoryRoot = intCategoryID
                    objCategories.Add(CreateCategory(intCategoryID, strModuleName, oNLBase.CategoryNewsArticles))
                    Dim NACategories() As ItemCategoryInfo = mpvn.GetCategories(mod1.ModuleLevelId, userInfo, portalsettings)
                    Dim blnReading As Boolean = False
                    For Each modcat As ItemCategoryInfo In NACategories
                        If blnReading = True Then
                            ' For example, if the module node is N and the article category ID is
                            ' 12, the child gets N + 12.
                            intCategoryID = modcat.CategoryId + intNACategoryRoot
                            ' Strips the "(id)" prefix from the article provider's name, so "(12)
                            ' Sports" becomes "Sports"; GetNACategoryInfo rebuilds that prefix
                            ' when decoding.
                            Dim strCategoryName As String = Trim(Mid(modcat.CategoryName, InStr(modcat.CategoryName, ")") + 1))
                            objCategories.Add(CreateCategory(intCategoryID, strModuleName & " ~ " & strCategoryName, intNACategoryRoot))
                        End If
                        ' Entries up to and including the one named "Categories" are skipped; only
                        ' the entries after it are treated as real article categories.
                        If modcat.CategoryName = "Categories" Then blnReading = True 'ugly hack
                    Next
                Next
            Catch

            End Try
        End If

        Return objCategories.ToArray(GetType(ITCrossing.ItemCategoryInfo))
    End Function

    ''' <summary>
    ''' Each stored category ID is turned back into a name by searching a freshly built tree. IDs no
    ''' longer in the tree get an empty name, and no category is marked primary.
    ''' </summary>
    Public Function GetItemCategories(ByVal itemId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings) As ITCrossing.ItemCategory() Implements IPublishable.GetItemCategories
        Dim objNewsletterController As New CYVANIX.HTMLNewsletter.NewsletterController
        Dim objNewsletter As CYVANIX.HTMLNewsletter.NewsletterInfo = objNewsletterController.GetNewsletterbyID(itemId)
        Dim objItemCategories As New ArrayList
        If objNewsletter IsNot Nothing Then
            'Convert newsletter categories
            Dim objNewsletterCategoryController As New CYVANIX.HTMLNewsletter.NewsletterCategoryController
            Dim objNewsletterCategorys As ArrayList = objNewsletterCategoryController.GetNewsletterCategorysByNewsletterID(objNewsletter.NewsletterID)
            For Each objNewsletterCategory As CYVANIX.HTMLNewsletter.NewsletterCategoryInfo In objNewsletterCategorys

                Dim objItemCategory As New ITCrossing.ItemCategory
                objItemCategory.CategoryId = objNewsletterCategory.CategoryID.ToString()
                objItemCategory.CategoryName = GetCategoryNameFromCategoryID(objItemCategory.CategoryId, "", userInfo, portalsettings)
                objItemCategory.IsPrimary = False
                objItemCategories.Add(objItemCategory)

            Next
        End If
        Return objItemCategories.ToArray(GetType(ITCrossing.ItemCategory))
    End Function

    Public Function NewCategory(ByVal moduleLevelId As String, ByVal category As ITCrossing.NewItemCategory, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings) As Integer Implements IPublishable.NewCategory

    End Function

    ''' <summary>
    ''' First, stored categories missing from the new list are deleted. Then each category in the
    ''' new list triggers its action: send to yourself, set an article category, or send to a role.
    ''' Sending therefore repeats on every call for each listed email category.
    ''' </summary>
    Public Function SetItemCategories(ByVal itemId As String, ByVal itemCategories() As ITCrossing.ItemCategory, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings) As Boolean Implements IPublishable.SetItemCategories
        Dim objNL As New CYVANIX.HTMLNewsletter.NewsletterController
        Dim objNLinfo As CYVANIX.HTMLNewsletter.NewsletterInfo = objNL.GetNewsletterbyID(CType(itemId, Integer))
        If objNLinfo Is Nothing Then Return False
        Dim objNLC As New CYVANIX.HTMLNewsletter.NewsletterCategoryController
        Dim objCats As ArrayList = objNLC.GetNewsletterCategorysByNewsletterID(CType(itemId, Integer))

        For Each objCat As CYVANIX.HTMLNewsletter.NewsletterCategoryInfo In objCats
            Dim bDel As Boolean = True
            For Each newCat As ITCrossing.ItemCategory In itemCategories
                ' IDs are compared as strings, so the client must send IDs in the same plain
                ' integer form that ToString produces.
                If objCat.CategoryID.ToString = newCat.CategoryId Then bDel = False
            Next

            If bDel = True Then
                ' When a dropped category is an article category, the linked article survives only
                ' if some remaining category belongs to the same article module.
                If objCat.CategoryID > oNLBase.CategoryNewsArticles Then
                    Dim bRemove As Boolean = True
                    Dim objNACatInfo As New metaPostHTMLNewsletterProvider.NACategoryInfo
                    For Each newCat As ITCrossing.ItemCategory In itemCategories
                        objNACatInfo = GetNACategoryInfo(newCat.CategoryId.ToString, "", userInfo, portalsettings)
                        ' Each new category is decoded by name through the whole tree. Non-article
                        ' categories leave NAModuleID at 0 and so match only a newsletter whose
                        ' ArticleModuleID is also 0.
                        If objNLinfo.ArticleModuleID = objNACatInfo.NAModuleID Then
                            bRemove = False
                        End If
                    Next
                    If bRemove = True Then
                        objNACatInfo = Me.GetNACategoryInfo(objCat.CategoryID.ToString, "", userInfo, portalsettings)
                        Dim mpvn As New metaPostVentrianNewsArticleProvider
                        With objNLinfo
                            mpvn.DeleteItem(.ArticleID.ToString, userInfo, portalsettings, Item.ItemType.Page)
                            ' After the article is deleted, the newsletter is rewritten with
                            ' article ID and article module ID 0 so that it no longer points at
                            ' the removed article.
                            objNL.UpdateNewsletter(.NewsletterID, .NewsletterSummary, .NewsletterBody, .NewsletterDesc, .NewsletterAttachment, .NewsletterRoleSent, userInfo.UserID, userInfo.Email, .ModuleID, 0, 0, .Published)
                        End With

                    End If
                End If
                objNLC.DeleteNewsletterCategory(objCat.NewsletterID, objCat.CategoryID)
            End If
        Next
        objCats = Nothing
        objCats = objNLC.GetNewsletterCategorysByNewsletterID(CType(itemId, Integer))

        Dim objNLE As New CYVANIX.HTMLNewsletter.HTMLNewsletterEdit
        For Each newCat As ITCrossing.ItemCategory In itemCategories
            ' The checks run in this order: the Yourself ID first, then anything above the news
            ' article base, then anything above the email base. A value above both bases is
            ' therefore handled as an article category, not a role.
            If CType(newCat.CategoryId, Integer) = oNLBase.CategoryYourself Then
                objNLE.SendNewsletterYourself(userInfo.UserID, userInfo.Email, CType(itemId, Integer))
            ElseIf CType(newCat.CategoryId, Integer) > oNLBase.CategoryNewsArticles Then
                objNLE.SetVentrianCategory(CType(itemId, Integer), CType(newCat.CategoryId, Integer))
            ElseIf CType(newCat.CategoryId, Integer) > oNLBase.CategoryEmail Then
                Dim moduleController As New DotNetNuke.Entities.Modules.ModuleController
                Dim objModuleSettings As Hashtable = moduleController.GetModuleSettings(objNLinfo.ModuleID)
                ' The role is recovered from the category ID with the inverse of RoleToCategoryID
                ' used in GetCategories. The module's settings and published flag are passed
                ' through to the send.
                objNLE.SendNewsletterRole(objModuleSettings, portalsettings, oNLBase.CategoryIDToRole(newCat.CategoryId), CType(itemId, Integer), objNLinfo.Published)
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Resolves each category name on the item through the tree. The first article category fixes
    ''' the module, unless a module name was passed in, and later categories count only if their
    ''' module title matches. A non-article category has a Nothing title, which VB compares equal to
    ''' "", so it leaves the module unset.
    ''' </summary>
    Private Function CreateNewsArticle(ByVal inModuleName As String, ByVal inArticleID As Integer, ByVal item As ITCrossing.Item, ByVal userinfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings) As metaPostHTMLNewsletterProvider.NAArticleInfo
        Dim newNAInfo As New metaPostHTMLNewsletterProvider.NAArticleInfo
        Dim strModuleLevelID As String
        ' Both IDs start at 0, so callers can store this result unchanged when no article category
        ' is chosen.
        newNAInfo.ArticleModuleID = 0
        newNAInfo.ArticleID = 0
        Dim strModuleName As String = ""
        strModuleLevelID = ""
        If inModuleName IsNot Nothing Then strModuleName = inModuleName
        Dim aNACategories As New ArrayList
        For Each stCategory As String In item.Categories
            Dim objNACatInfo As metaPostHTMLNewsletterProvider.NACategoryInfo = GetNACategoryInfo("", stCategory, userinfo, portalsettings)
            If strModuleName = "" Or objNACatInfo.NAModuleTitle = strModuleName Then
                strModuleLevelID = objNACatInfo.NAmoduleLevelID
                newNAInfo.ArticleModuleID = objNACatInfo.NAModuleID
                strModuleName = objNACatInfo.NAModuleTitle
                ' Module-only entries decode to an empty category name and are skipped. Only "(id)
                ' name" strings are forwarded to the article provider.
                If objNACatInfo.NACategoryName <> "" Then
                    aNACategories.Add(objNACatInfo.NACategoryName)
                End If
            End If
        Next
        If Not strModuleName = "" Then
            Dim mpvn As New metaPostVentrianNewsArticleProvider
            ' This overwrites the caller's item, replacing the newsletter categories with the
            ' article category names, so the same item can be handed to the article provider.
            item.Categories = aNACategories.ToArray(GetType(String))
            ' An empty name from the caller means no article exists yet, so one is created.
            ' Otherwise the existing article ID is placed in item.ItemId and the article is edited
            ' in place.
            If inModuleName <> "" Then
                newNAInfo.ArticleID = inArticleID
                item.ItemId = inArticleID.ToString
                mpvn.EditItem(strModuleLevelID, userinfo, portalsettings, item)
            Else
                newNAInfo.ArticleID = mpvn.NewItem(strModuleLevelID, userinfo, portalsettings, item)
            End If
        End If

        Return newNAInfo
    End Function

    ''' <summary>
    ''' Description repeats the name, and the URLs are left empty because newsletter categories have
    ''' no pages or feeds of their own.
    ''' </summary>
    Private Function CreateCategory(ByVal CategoryID As Integer, ByVal CategoryName As String, ByVal ParentId As Integer) As ITCrossing.ItemCategoryInfo
        Dim newCategoryInfo As New ITCrossing.ItemCategoryInfo

        With newCategoryInfo
            .CategoryId = CategoryID
            .CategoryName = CategoryName
            .Description = CategoryName
            .ParentId = ParentId
            .HtmlUrl = ""
            .RssUrl = ""
        End With
        Return newCategoryInfo
    End Function

    ''' <summary>
    ''' Accepts either an ID or a name and fills in the other one by searching the tree. For article
    ''' categories, it then decodes the module level ID, module ID, article category ID and "(id)
    ''' name" string, so that they can be sent to the article provider.
    ''' </summary>
    Public Function GetNACategoryInfo(ByVal CategoryID As String, ByVal CategoryName As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings) As metaPostHTMLNewsletterProvider.NACategoryInfo
        Dim objNACatInfo As New metaPostHTMLNewsletterProvider.NACategoryInfo 'new Ventrian Manage Articles Category Info object
        If CategoryID <> "" Then
            objNACatInfo.CategoryID = CategoryID
            objNACatInfo.CategoryName = GetCategoryNameFromCategoryID(CategoryID, "", userInfo, portalSettings)
        Else
            objNACatInfo.CategoryName = CategoryName
            objNACatInfo.CategoryID = GetCategoryIDFromCategoryName(CategoryName, "", userInfo, portalSettings)
        End If
        If CType(objNACatInfo.CategoryID, Integer) > oNLBase.CategoryNewsArticles Then
            Dim NAcategoryID As Integer = CType(objNACatInfo.CategoryID, Integer)
            ' Removing the news article base leaves module level ID times the multiplier, plus the
            ' article category ID.
            NAcategoryID = NAcategoryID - oNLBase.CategoryNewsArticles
            Dim strModuleLevelID As String = NAcategoryID.ToString
            Dim l As Integer = Len(oNLBase.CategoryNAMultiplier) - 1
            ' Dropping the last l digits leaves the module level ID. For example, with l = 3, a
            ' remainder of 57012 gives module level "57".
            objNACatInfo.NAmoduleLevelID = Left(strModuleLevelID, Len(strModuleLevelID) - l)
            objNACatInfo.NAModuleID = MetaPostServices.GetModuleIdByTabModuleId(objNACatInfo.NAmoduleLevelID)
            ' The last l digits of the full category ID become the article category ID; CInt drops
            ' leading zeros, so "012" becomes "12".
            objNACatInfo.NACategoryID = CInt(Mid(objNACatInfo.CategoryID, Len(objNACatInfo.CategoryID) - l + 1)).ToString
            ' Child nodes are named "Module ~ Category", so the text before the tilde is the
            ' module title. A module node has no tilde, and it decodes with an empty article
            ' category name.
            If InStr(objNACatInfo.CategoryName, "~") > 0 Then
                objNACatInfo.NAModuleTitle = Trim(Left(objNACatInfo.CategoryName, InStr(objNACatInfo.CategoryName, "~") - 1))
                objNACatInfo.NACategoryName = String.Format("({0}) {1}", objNACatInfo.NACategoryID, Trim(Mid(objNACatInfo.CategoryName, InStr(objNACatInfo.CategoryName, "~") + 1)))
            Else
                objNACatInfo.NAModuleTitle = objNACatInfo.CategoryName
                objNACatInfo.NACategoryName = ""
            End If
        End If

        Return objNACatInfo
    End Function
    ''' <summary>
    ''' This is the inverse of the decoding in GetNACategoryInfo. For example, module level 57 gives
    ''' 57 times the multiplier, plus the news article base. Non-numeric input throws in CType.
    ''' </summary>
    Private Function NAModToCategory(ByVal ModuleLevelID As String) As String
        Dim intModuleID As Integer = CType(ModuleLevelID, Integer)
        Return ((intModuleID * oNLBase.CategoryNAMultiplier) + oNLBase.CategoryNewsArticles).ToString
    End Function
    ''' <summary>
    ''' When a module appears on several tabs, the title comes from its lowest TabID. For example,
    ''' tabs 40 and 12 give the title from tab 12. The result is cached per module ID, so later
    ''' title changes show only once the cache entry is gone.
    ''' </summary>
    Private Function GetModuleTitle(ByVal intModuleID As Integer) As String
        Dim strCacheKey As String = "HTMLNModuleTitle" & intModuleID.ToString
        Dim ModuleTitle As String = CType(DotNetNuke.Common.Utilities.DataCache.GetCache(strCacheKey), String)
        Dim intPID As Integer
        If ModuleTitle Is Nothing Then
            Dim objModuleController As New DotNetNuke.Entities.Modules.ModuleController
            Dim moduleTabs As ArrayList = objModuleController.GetModuleTabs(intModuleID)
            intPID = 0
            For Each objModule As DotNetNuke.Entities.Modules.ModuleInfo In moduleTabs
                If objModule.TabID < intPID Or intPID = 0 Then
                    ModuleTitle = objModule.ModuleTitle
                    intPID = objModule.TabID
                End If
            Next
            DotNetNuke.Common.Utilities.DataCache.SetCache(strCacheKey, ModuleTitle)
        End If
        Return ModuleTitle

    End Function

    ''' <summary>
    ''' Rebuilds the whole tree on each call. If several entries share an ID, the last one wins, and
    ''' an empty string means no match.
    ''' </summary>
    Private Function GetCategoryNameFromCategoryID(ByVal CategoryID As String, ByVal moduleLevelId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings) As String
        Dim objCategories() As ITCrossing.ItemCategoryInfo = GetCategories(moduleLevelId, userInfo, portalSettings)
        Dim strCatName As String = ""
        For Each cat As ITCrossing.ItemCategoryInfo In objCategories
            If CategoryID = cat.CategoryId.ToString Then
                strCatName = cat.CategoryName
            End If
        Next
        Return strCatName
    End Function

    ''' <summary>
    ''' Matches by exact display name against a rebuilt tree. Duplicate names resolve to the last
    ''' one, and no match returns an empty string, which GetNACategoryInfo then converts to an
    ''' integer.
    ''' </summary>
    Private Function GetCategoryIDFromCategoryName(ByVal CategoryName As String, ByVal moduleLevelId As String, ByVal userInfo As DotNetNuke.Entities.Users.UserInfo, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings) As String
        Dim objCategories() As ITCrossing.ItemCategoryInfo = GetCategories(moduleLevelId, userInfo, portalSettings)
        Dim strCatID As String = ""
        For Each cat As ITCrossing.ItemCategoryInfo In objCategories
            If CategoryName = cat.CategoryName.ToString Then
                strCatID = cat.CategoryId.ToString
            End If
        Next
        Return strCatID
    End Function

    Private Function AddHref(ByVal Content As String, ByVal portalSettings As DotNetNuke.Entities.Portals.PortalSettings) As String
        Dim objNLE As New CYVANIX.HTMLNewsletter.HTMLNewsletterEdit
        Dim strurldomain As String = objNLE.GetDomainURL(portalSettings)
        Dim newContent As String = Content
        newContent = Replace(newContent, "src=""/", "src=""http://" & strurldomain & "/")
        newContent = Replace(newContent, "href=""/", "href=""http://" & strurldomain & "/")
        Return newContent
    End Function

    ''' <summary>
    ''' The link points to the portal's active tab, with ViewID set to the newsletter ID; the
    ''' permalink is the same URL. The newsletter description is used as the title.
    ''' </summary>
    Private Function CreateItem(ByVal objNewsletter As CYVANIX.HTMLNewsletter.NewsletterInfo, ByVal portalsettings As DotNetNuke.Entities.Portals.PortalSettings) As ITCrossing.Item
        Dim item As New Item
        With item
            .ItemId = objNewsletter.NewsletterID
            .ItemType = Item.ItemType.Page
            .StyleDetectionPost = False
            .StyleId = ""
            .AuthorId = objNewsletter.NewsletterUserID.ToString
            .Content = objNewsletter.NewsletterBody
            .DateCreated = objNewsletter.DateCreated
            .Link = "~/Default.aspx?tabid=" & portalsettings.ActiveTab.TabID & "&ViewID=" & objNewsletter.NewsletterID
            .Permalink = .Link
            .Publish = objNewsletter.Published
            .Summary = objNewsletter.NewsletterSummary
            .Title = objNewsletter.NewsletterDesc
        End With
        Return item
    End Function

    ''' <summary>
    ''' Holds one category as the tree shows it, together with its decoded article parts. The NA
    ''' fields stay unset for email categories.
    ''' </summary>
    Public Class NACategoryInfo
        Private _CategoryName As String
        Public Property CategoryName() As String
            Get
                Return _CategoryName
            End Get
            Set(ByVal Value As String)
                _CategoryName = Value
            End Set
        End Property

        Private _CategoryID As String
        Public Property CategoryID() As String
            Get
                Return _CategoryID
            End Get
            Set(ByVal Value As String)
                _CategoryID = Value
            End Set
        End Property
        Private _NAmoduleLevelID As String
        Public Property NAmoduleLevelID() As String
            Get
                Return _NAmoduleLevelID
            End Get
            Set(ByVal Value As String)
                _NAmoduleLevelID = Value
            End Set
        End Property
        Private _NAModuleID As Integer
        Public Property NAModuleID() As Integer
            Get
                Return _NAModuleID
            End Get
            Set(ByVal Value As Integer)
                _NAModuleID = Value
            End Set
        End Property
        Private _NACategoryName As String
        Public Property NACategoryName() As String
            Get
                Return _NACategoryName
            End Get
            Set(ByVal Value As String)
                _NACategoryName = Value
            End Set
        End Property
        Private _NACategoryID As String
        Public Property NACategoryID() As String
            Get
                Return _NACategoryID
            End Get
            Set(ByVal Value As String)
                _NACategoryID = Value
            End Set
        End Property
        Private _NAModuleTitle As String
        Public Property NAModuleTitle() As String
            Get
                Return _NAModuleTitle
            End Get
            Set(ByVal Value As String)
                _NAModuleTitle = Value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Result of CreateNewsArticle. Both fields stay 0 when no article category was selected, and
    ''' they are stored on the newsletter to link it to its article.
    ''' </summary>
    Public Class NAArticleInfo
        Private _ArticleModuleID As Integer
        Public Property ArticleModuleID() As Integer
            Get
                Return _ArticleModuleID
            End Get
            Set(ByVal Value As Integer)
                _ArticleModuleID = Value
            End Set
        End Property
        Private _ArticleID As Integer
        Public Property ArticleID() As Integer
            Get
                Return _ArticleID
            End Get
            Set(ByVal Value As Integer)
                _ArticleID = Value
            End Set
        End Property
    End Class
End Class
