' The example host: it sets up the site of Site.vb, signs its writer in, loads the provider as the
' blog-publishing host does and turns each line of standard input into one call of the provider.
Imports ITCrossing

Module Program
    ''' <summary>
    ''' The provider is held as IPublishable, so every call goes through the interface, as the
    ''' blog-publishing host makes it. One instance serves every command read from the input.
    ''' </summary>
    Private objProvider As IPublishable = New metaPostHTMLNewsletterProvider

    Sub Main()
        ' Setup empties and refills the shared in-memory lists, so it must run before any provider
        ' call reads the site.
        Site.Setup()
        ' Both handlers only print. Each mail that the newsletter stub sends, and each article
        ' change that the news stub raises, shows up between the echoed command and that command's
        ' own result.
        AddHandler DotNetNuke.Services.Mail.Mail.MailSent, Sub(objMessage) Console.WriteLine("  mail to {0}: {1}", objMessage.To, objMessage.Subject)
        AddHandler metaPostVentrianNewsArticleProvider.ArticleChanged,
            Sub(strChange, objArticle) Console.WriteLine("  article {0} {1}: module {2}, ""{3}"", categories {4}", objArticle.ArticleID, strChange, objArticle.ModuleID, objArticle.Title, String.Join("; ", objArticle.Categories))
        ' The provider's fixed properties are printed once, before any command is read.
        Console.WriteLine("ProviderKey: " & objProvider.ProviderKey)
        Console.WriteLine("SettingsUserControlPath: " & objProvider.SettingsUserControlPath)
        Console.WriteLine("LocalizationFilePath: " & objProvider.LocalizationFilePath)
        Console.WriteLine("AttachmentUploadPath: " & objProvider.AttachmentUploadPath)
        Console.WriteLine("ImageUploadPath: " & objProvider.ImageUploadPath)
        Console.WriteLine("ManifestFilePath: " & objProvider.ManifestFilePath)
        ' ReadLine returns Nothing only at the end of input, which ends the loop. An empty line
        ' still reaches Run: its command is "", which matches no case and prints "unknown
        ' command".
        Dim strLine As String = Console.ReadLine()
        Do While strLine IsNot Nothing
            Console.WriteLine("> " & strLine)
            Run(strLine)
            strLine = Console.ReadLine()
        Loop
    End Sub

    ' One command a line: modules, categories, new <post>, edit <id>|<post>, get <id>, recent <n>,
    ' delete <id>, postcats <id>, setcats <id>|<category id>|...; a post is title|summary|content|categories,
    ' the categories' names split by ";", and a fifth field "draft" for a post that is not published.
    Private Sub Run(ByVal strLine As String)
        ' The command is the text before the first space, or the whole line when there is no
        ' space.
        Dim strCommand As String = strLine.Split(" "c)(0)
        ' Mid takes the text after the first space and splits it on "|". For example, "edit
        ' 4|T|S|C|News ~ Events" gives {"4","T","S","C","News ~ Events"}. A line without a space
        ' makes Mid start past the end, which gives "" and so strArgs = {""}.
        Dim strArgs() As String = Mid(strLine, Len(strCommand) + 2).Split("|"c)
        With objProvider
            Select Case strCommand
                Case "modules"
                    ' The provider's own ProviderKey is passed back to it, so the modules listed
                    ' are the ones it reports for that key.
                    For Each objModule As ModuleInfoStruct In .GetModulesForUser(Writer, Portal, .ProviderKey)
                        Console.WriteLine("  {0} {1}", objModule.ModuleLevelId, objModule.ModuleName)
                    Next
                Case "categories"
                    ' Every newsletter command uses tab-module id "71"; the news module's "72" is
                    ' never passed from here.
                    For Each objCategory As ItemCategoryInfo In .GetCategories(NewsletterTabModuleID, Writer, Portal)
                        Console.WriteLine("  {0} (parent {1}) {2}", objCategory.CategoryId, objCategory.ParentId, objCategory.CategoryName)
                    Next
                Case "new"
                    ' The item is built with an empty id, because NewItem makes the id and returns
                    ' it.
                    Console.WriteLine("  new id: " & .NewItem(NewsletterTabModuleID, Writer, Portal, ToItem(strArgs, "")))
                Case "edit"
                    ' The first field is the id and the rest form the post. "edit 3|T|S|C|Cat"
                    ' calls ToItem({"T","S","C","Cat"}, "3").
                    Console.WriteLine("  " & .EditItem(NewsletterTabModuleID, Writer, Portal, ToItem(strArgs.Skip(1).ToArray(), strArgs(0))))
                Case "get"
                    ' Page is the only ItemType value, so get and delete always pass it.
                    PrintItem(.GetItem(strArgs(0), Writer, Portal, ItemBase.ItemType.Page))
                Case "recent"
                    ' The count arrives as a string and is converted on the way to the Integer
                    ' parameter. "recent 2" asks for at most two items; text that is not a number
                    ' throws InvalidCastException, and Run catches nothing.
                    For Each objItem As Item In .GetRecentItems(NewsletterTabModuleID, Writer, Portal, strArgs(0), IPublishable.RecentItemsRequestType.Posts, .ProviderKey)
                        PrintItem(objItem)
                    Next
                Case "delete"
                    Console.WriteLine("  " & .DeleteItem(strArgs(0), Writer, Portal, ItemBase.ItemType.Page))
                Case "postcats"
                    For Each objCategory As ItemCategory In .GetItemCategories(strArgs(0), Writer, Portal)
                        Console.WriteLine("  {0} {1}", objCategory.CategoryId, objCategory.CategoryName)
                    Next
                Case "setcats"
                    ' Every field after the item id becomes an ItemCategory with only CategoryId
                    ' set; its name stays Nothing. "setcats 4|2|500000001" gives item "4" the
                    ' categories 2 and 500000001.
                    Dim objCategories() As ItemCategory = strArgs.Skip(1).Select(Function(strID) New ItemCategory With {.CategoryId = strID}).ToArray()
                    Console.WriteLine("  " & .SetItemCategories(strArgs(0), objCategories, Writer, Portal))
                Case Else
                    Console.WriteLine("  unknown command")
            End Select
        End With
    End Sub

    Private Function ToItem(ByVal strFields() As String, ByVal strItemID As String) As Item
        ' At least four fields are needed, or strFields(3) throws IndexOutOfRangeException.
        ' Contains compares whole fields, so the item is a draft when any field is exactly
        ' "draft", not only the fifth. RemoveEmptyEntries drops blanks: "Yourself;;News ~ Events"
        ' gives two names, and an empty fourth field gives an empty array.
        Return New Item With {.ItemId = strItemID, .Title = strFields(0), .Summary = strFields(1), .Content = strFields(2),
            .Categories = strFields(3).Split(";"c, StringSplitOptions.RemoveEmptyEntries), .Publish = Not strFields.Contains("draft")}
    End Function

    Private Sub PrintItem(ByVal objItem As Item)
        ' A null item, for example from get with an unknown id, prints "no item" and stops there.
        If objItem Is Nothing Then Console.WriteLine("  no item") : Return
        Console.WriteLine("  item")
        ' GetProperties returns public Shared as well as instance properties, so the Shared
        ' ItemType is listed too. GetValue ignores the item for that one.
        For Each objProperty As Reflection.PropertyInfo In GetType(Item).GetProperties()
            Dim objValue As Object = objProperty.GetValue(objItem)
            ' String arrays are joined, so Categories shows its names rather than the array's type
            ' name. A Nothing value fails the TypeOf test and prints as blank.
            If TypeOf objValue Is String() Then objValue = String.Join("; ", objValue)
            Console.WriteLine("    {0}: {1}", objProperty.Name, objValue)
        Next
    End Sub
End Module
