Imports System.Collections.ObjectModel
Imports cyreTia
Imports Xunit

''' <summary>
''' The data paths the ingredient options window and the shopping list print rest on.
''' </summary>
Public Class WindowsDataTests
    Inherits DbTest

    ''' <summary>
    ''' An edited copy is saved: only the two codes change, and every other field must come back as
    ''' inserted.
    ''' </summary>
    <Fact>
    Public Sub BulkIngredientChangeSavesCodesAndKeepsTheOtherFields()
        Dim soap As New Ingredient With {.ingredientname = "soap", .plural = "soaps", .appearsinshoppinglist = 0,
            .preferredbrand = "Acme", .defaultquantity = "2"}
        Assert.True(soap.InsertNewIngredient() > 0)
        AddIngredient("salt", "salt")
        Assert.True(Ingredient.ReadIngredients())

        ' As BulkIngredients saves an edited copy of a row of the shared list.
        Dim row = CType(Ingredient.ingredientlist.Single(Function(i) i.ingredientname = "soap").Clone, Ingredient)
        ' The row is a clone, so the shared list keeps its old values until it is read again after
        ' the save.
        row.appearsinshoppinglist = 3
        row.noningredient = 1
        ' Returns 1, the one row changed for the ingredient named by the argument.
        Assert.Equal(1, row.UpdateExistingIngredient(row.ingredientname))

        Assert.True(Ingredient.ReadIngredients())
        Dim rd = Ingredient.ingredientlist.Single(Function(i) i.ingredientname = "soap")
        Assert.Equal({3, 1}, {rd.appearsinshoppinglist, rd.noningredient})
        ' Plural, brand and default quantity were not edited, and they are kept by the update.
        Assert.Equal({"soaps", "Acme", "2"}, {rd.plural, rd.preferredbrand, rd.defaultquantity})
        Dim salt = Ingredient.ingredientlist.Single(Function(i) i.ingredientname = "salt")
        ' Salt keeps its zero codes, since the update reached only soap.
        Assert.Equal({0, 0}, {salt.appearsinshoppinglist, salt.noningredient})
    End Sub

    <Fact>
    Public Sub ShoppingListReadForPrintingGroupsItemsBySection()
        Dim sh As New Shop With {.storename = "Corner shop"}
        Assert.Equal(1, sh.InsertStoreDb(True))
        Assert.True(sh.GetStoreId())
        Dim sections As New Dictionary(Of String, Integer)
        ' Bakery gets shopping sequence 1 and Dairy gets 3, so Bakery comes first although Dairy
        ' is inserted first.
        For Each s In {("Dairy", 3), ("Bakery", 1)}
            sh.storesectionrec = New Shop.StoreSection With {.sectionname = s.Item1, .storeisleid = -1, .shoppingsequence = s.Item2}
            Assert.True(sh.InsertStoreSection() AndAlso sh.GetStoreSectionId())
            sections(s.Item1) = sh.storesectionrec.storesectionid
        Next
        Dim items As New ObservableCollection(Of ShoppingList.ShoppingItem)
        For Each s In {("milk", "Dairy"), ("bread", "Bakery"), ("cheese", "Dairy"), ("soap", "")}
            Dim ing = AddIngredient(s.Item1, s.Item1)
            If s.Item2 <> "" Then
                ing.ingredientlocationlist = New ObservableCollection(Of IngredientLocation) From {
                    New IngredientLocation With {.storeid = sh.storeid, .storesectionid = sections(s.Item2)}}
                Assert.True(ing.InsertIngredientLocations(ing.ingredientid))
            End If
            items.Add(New ShoppingList.ShoppingItem With {.ingredientid = ing.ingredientid, .isselected = 1})
        Next
        Dim sl As New ShoppingList With {.slistname = "Weekly", .slistdate = New Date(2024, 3, 4), .sliststoreid = sh.storeid,
            .shoppingitemslist = items}
        Assert.Equal(1, sl.InsertShoppingListDb())
        ' The insert returns a row count, so the list id is read back by name and date.
        sl.slistid = ReadId("GetShoppingListId", "SListId", sl.slistname, sl.slistdate)
        Assert.True(sl.InsertShoppingListItems())

        ' As PrintDlg reads the list: the editor's reads on a fresh object.
        Dim psl As New ShoppingList With {.slistid = sl.slistid, .sliststoreid = sh.storeid, .curstore = sh}
        Assert.True(psl.ReadShoppingListItemsDB())
        Assert.True(psl.AddLocationInfo(), psl.slmsg)
        ' Items are read, then given their store sections, then the list is built, in that order.
        psl.CreateShoppingItemsList()
        Dim groups = psl.shoppingitemslist.GroupBy(Function(i) i.sectionname).ToList
        ' GroupBy keeps the order the items already have, so this checks the built list runs by
        ' shopping sequence, with soap, which has no location, last under "Unknown".
        Assert.Equal({"Bakery", "Dairy", "Unknown"}, groups.Select(Function(g) g.Key))
        ' Within Dairy, cheese precedes milk although milk was added first.
        Assert.Equal({"cheese", "milk"}, groups(1).Select(Function(i) i.ingredientname))
        Assert.Equal("soap", groups(2).Single.ingredientname)
    End Sub

End Class
