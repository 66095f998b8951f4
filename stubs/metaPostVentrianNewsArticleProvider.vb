' Stand-in for the news-article provider that the newsletter provider hands its articles to, with the news
' modules' categories and articles held in memory.
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Users

Namespace ITCrossing
    Public Class ArticleInfo
        Public Property ArticleID As Integer
        Public Property ModuleID As Integer
        Public Property Title As String
        Public Property Summary As String
        Public Property Content As String
        Public Property Publish As Boolean
        Public Property Categories As String()
    End Class

    Public Class metaPostVentrianNewsArticleProvider
        ' Each news module's category names by module id; a category's id is its place in the list, from 1.
        Public Shared Categories As New Hashtable
        Public Shared Articles As New List(Of ArticleInfo)
        Public Shared Event ArticleChanged(ByVal strChange As String, ByVal objArticle As ArticleInfo)
        Private Shared intLastID As Integer

        Public ReadOnly Property ProviderKey() As String
            Get
                Return MetaPostServices.GetFriendlyNameFromModuleDefinition("News Articles")
            End Get
        End Property

        Public Function GetModulesForUser(ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal providerKey As String) As ModuleInfoStruct()
            Return MetaPostServices.GetModulesForUser(providerKey, userInfo.UserID, portalSettings.PortalID)
        End Function

        ' What the host shows above a module's categories comes first, then "Categories", then each as "(id) name".
        Public Function GetCategories(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings) As ItemCategoryInfo()
            Dim objCategories As New ArrayList From {New ItemCategoryInfo With {.CategoryName = "Featured"}, New ItemCategoryInfo With {.CategoryName = "Categories"}}
            Dim strNames() As String = Categories(MetaPostServices.GetModuleIdByTabModuleId(moduleLevelId))
            For intID As Integer = 1 To If(strNames Is Nothing, 0, strNames.Length)
                objCategories.Add(New ItemCategoryInfo With {.CategoryId = intID, .CategoryName = String.Format("({0}) {1}", intID, strNames(intID - 1))})
            Next
            Return objCategories.ToArray(GetType(ItemCategoryInfo))
        End Function

        Public Function NewItem(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal item As Item) As String
            intLastID += 1
            Dim objArticle As New ArticleInfo With {.ArticleID = intLastID, .ModuleID = MetaPostServices.GetModuleIdByTabModuleId(moduleLevelId)}
            Articles.Add(objArticle)
            Save(objArticle, item, "saved")
            Return objArticle.ArticleID.ToString
        End Function

        Public Function EditItem(ByVal moduleLevelId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal item As Item) As Boolean
            Dim objArticle As ArticleInfo = Articles.Find(Function(a) a.ArticleID.ToString = item.ItemId)
            If objArticle Is Nothing Then Return False
            Save(objArticle, item, "edited")
            Return True
        End Function

        Public Function DeleteItem(ByVal itemId As String, ByVal userInfo As UserInfo, ByVal portalSettings As PortalSettings, ByVal itemType As Item.ItemType) As Boolean
            Dim objArticle As ArticleInfo = Articles.Find(Function(a) a.ArticleID.ToString = itemId)
            If objArticle Is Nothing Then Return False
            Articles.Remove(objArticle)
            RaiseEvent ArticleChanged("deleted", objArticle)
            Return True
        End Function

        Private Sub Save(ByVal objArticle As ArticleInfo, ByVal item As Item, ByVal strChange As String)
            With objArticle
                .Title = item.Title
                .Summary = item.Summary
                .Content = item.Content
                .Publish = item.Publish
                .Categories = item.Categories
            End With
            RaiseEvent ArticleChanged(strChange, objArticle)
        End Sub
    End Class
End Namespace
