Imports System.Data
Imports System.Data.OleDb
Imports cyreTia
Imports Xunit

''' <summary>
''' Runs catalogue maintenance (categories, ingredients, measurement units, stores with their aisles
''' and sections, and ingredient locations) against the fresh migrated database that DbTest builds
''' for each test. Each test goes through the program's own classes and saved queries: it inserts
''' rows, reads their ids back by name, reloads the static lists and then updates and deletes.
''' Recipes.categorieslist, Ingredient.ingredientlist, MeasurementUnit.measurementunitlist and
''' Shop.storelist are shared static state that only a Read call refreshes, so every assertion on
''' them follows such a call. The helpers fill Shop.storesectionrec or Shop.storeid through a Get*Id
''' query after each insert, and later calls depend on those ids.
''' </summary>
Public Class CatalogueTests
    Inherits DbTest

    <Fact>
    Public Sub CategoryIsInsertedReadWithParentNameUpdatedAndDeleted()
        ' The migrated database starts with one category, General, which the base class
        ' constructor loaded into this list.
        Dim general = Recipes.categorieslist(0)
        ' As MtnCategories inserts a child category and reads its id back.
        Dim cm As New OleDbCommand("InsertNewCategory", DbCommon.conn) With {.CommandType = CommandType.StoredProcedure}
        ' ReadId adds every value under the one name @p, so saved-query parameters bind by
        ' position, and the order of these three calls must match the query's.
        cm.Parameters.AddWithValue("@Name", "Soups")
        ' Passed as the text "0", yet it reads back as a false isexpanded.
        cm.Parameters.AddWithValue("@Is Expanded", "0")
        cm.Parameters.AddWithValue("@Parent Category", general.categoriesid)
        ' ExecuteNonQuery gives the number of rows affected, which is 1 for a single inserted
        ' category.
        Assert.Equal(1, cm.ExecuteNonQuery())
        ' The insert gives no id back, so the new row's id is looked up by its name.
        Dim soupid = ReadId("GetCategoryId", "CategoriesId", "Soups")

        Dim cat As New Category
        Assert.True(cat.ReadCategories())
        Dim soups = cat.FindCategory(soupid)
        ' The stored parent id is resolved to the parent's name when the categories are read.
        Assert.Equal(general.categoriesid, soups.parent)
        Assert.Equal("General", soups.parentname)
        Assert.False(soups.isexpanded)
        ' A top-level category reads back with parent -1 and an empty parent name.
        Assert.Equal(-1, cat.FindCategory(general.categoriesid).parent)
        Assert.Equal("", cat.FindCategory(general.categoriesid).parentname)

        cm = New OleDbCommand("UpdateCategory", DbCommon.conn) With {.CommandType = CommandType.StoredProcedure}
        cm.Parameters.AddWithValue("@Name", "Broths")
        ' A DBNull parent turns the category into a top-level one, which reads back as -1 below.
        cm.Parameters.AddWithValue("@Parent Category", DBNull.Value)
        ' The id is passed as text.
        cm.Parameters.AddWithValue("@Category Id", soupid.ToString)
        Assert.Equal(1, cm.ExecuteNonQuery())
        Assert.True(cat.ReadCategories())
        Assert.Equal(-1, cat.FindCategory(soupid).parent)
        ' The lowercase search still finds Broths, at position 0, ahead of General.
        Assert.Equal(0, cat.IsCategoryInList("broths"))

        Assert.True(cat.DbDeleteCategory(soupid))
        ' Deleting an id that is already gone returns False.
        Assert.False(cat.DbDeleteCategory(soupid))
        Assert.True(cat.ReadCategories())
        ' After the delete only the starting General category is left.
        Assert.Equal(1, Recipes.categorieslist.Count)
    End Sub

    <Fact>
    Public Sub IngredientIsStoredWithLocationsUpdatedAndDeleted()
        Dim sh = AddStore("Corner shop")
        ' An aisle id of -1 puts the section directly under the store, outside any aisle.
        Dim dairyid = AddSection(sh, "Dairy", -1, 1)
        Dim ing As New Ingredient With {.ingredientname = "butter", .plural = "butter", .appearsinshoppinglist = 1,
            .noningredient = 0, .preferredbrand = "Acme", .defaultquantity = "250 g"}
        ' InsertNewIngredient returns the new row's id, which the location insert below needs.
        Dim newid = ing.InsertNewIngredient()
        Assert.True(newid > 0)
        ' The second location names a store but no section, so its section id stays 0 when stored
        ' and read back.
        ing.ingredientlocationlist = New ObjectModel.ObservableCollection(Of IngredientLocation) From {
            New IngredientLocation With {.storeid = sh.storeid, .storesectionid = dairyid},
            New IngredientLocation With {.storeid = AddStore("Market").storeid}}
        Assert.True(ing.InsertIngredientLocations(newid))

        Assert.True(ing.ReadIngredientLocations(newid))
        Assert.Equal({"Corner shop", "Market"}, ing.ingredientlocationlist.Select(Function(l) l.storename))
        Assert.Equal("Dairy", ing.ingredientlocationlist(0).sectionname)
        Assert.Equal(0, ing.ingredientlocationlist(1).storesectionid)
        ' The fresh database holds no ingredients, so butter is the single row.
        Assert.True(Ingredient.ReadIngredients())
        Dim rd = Ingredient.ingredientlist.Single
        Assert.Equal({"butter", "Acme", "250 g"}, {rd.ingredientname, rd.preferredbrand, rd.defaultquantity})
        Assert.Equal(1, rd.appearsinshoppinglist)

        ing.plural = "butters"
        ' Clearing the brand stores a null, which reads back as Nothing.
        ing.preferredbrand = Nothing
        ' The new name is passed as an argument rather than taken from ing.ingredientname; the
        ' call returns the rows updated.
        Assert.Equal(1, ing.UpdateExistingIngredient("salted butter"))
        Assert.True(Ingredient.ReadIngredients())
        Assert.Equal("salted butter", Ingredient.ingredientlist.Single.ingredientname)
        Assert.Null(Ingredient.ingredientlist.Single.preferredbrand)

        ' No recipe uses butter, so the count is 0 before the ingredient is removed.
        Assert.Equal(0, New Category().GetIngredientRecipeCount(newid))
        ' The locations are deleted before the ingredient itself.
        Assert.True(ing.DeleteIngredientLocations())
        Assert.True(ing.DeleteIngredientOnly())
        ' A read that finds no rows still returns True, leaving the list empty.
        Assert.True(ing.ReadIngredientLocations(newid))
        Assert.Empty(ing.ingredientlocationlist)
        Assert.True(Ingredient.ReadIngredients())
        Assert.Empty(Ingredient.ingredientlist)
    End Sub

    <Fact>
    Public Sub IngredientIsFoundByItsPluralPastOneWithoutPlural()
        ' Basil has no plural and sorts first, so egg sits at index 1.
        AddIngredient("basil", Nothing)
        Dim egg = AddIngredient("egg", "eggs")
        Assert.True(Ingredient.ReadIngredients())
        Dim rd As New DbCommon.returndata With {.searchstring = " Eggs "}
        ' The search text " Eggs " has spaces and a capital, yet it matches the plural "eggs":
        ' index 1 is egg's position and plural 1 marks the plural form.
        egg.IsIngredientInList(rd)
        Assert.Equal({1, 1}, {rd.index, rd.plural})
    End Sub

    <Fact>
    Public Sub MeasurementUnitIsReadBackAndNotDeletedWhileARecipeUsesIt()
        Dim g = AddUnit("g", "g")
        ' The kg unit converts down to g, with ½ kg given as 500 g; both quantities are kept as
        ' text.
        Dim kg As New MeasurementUnit With {.measurementunitname = "kg", .measurementunitplural = "kgs",
            .sourceqtydown = "½", .mudownid = g.measurementunitid, .targetqtydown = "500"}
        Assert.True(kg.InsertNewMeasurementUnit() > 0)
        Assert.True(MeasurementUnit.ReadMeasurementUnits())
        Dim rd = MeasurementUnit.GetMuFromList(kg.measurementunitid)
        ' An unset upward quantity reads back as "", and an unset upward unit id reads back as 0.
        Assert.Equal({"kg", "kgs", "½", "500", ""}, {rd.measurementunitname, rd.measurementunitplural, rd.sourceqtydown, rd.targetqtydown, rd.sourceqtyup})
        Assert.Equal(g.measurementunitid, rd.mudownid)
        Assert.Equal(0, rd.muupid)

        Dim re = AddRecipe("Bread", Item(AddIngredient("flour", "flour"), "1", kg))
        ' One recipe (Bread) uses kg, and none uses g.
        Assert.Equal(1, kg.GetMeasurementUnitRecipeCount(kg.measurementunitid))
        Assert.Equal(0, g.GetMeasurementUnitRecipeCount(g.measurementunitid))
        ' g can be deleted although kg refers to it as its down unit; a second delete of the same
        ' id returns False.
        Assert.True(g.DbDeleteMeasurementUnit(g.measurementunitid))
        Assert.False(g.DbDeleteMeasurementUnit(g.measurementunitid))
        Assert.True(MeasurementUnit.ReadMeasurementUnits())
        Assert.Equal({"kg"}, MeasurementUnit.measurementunitlist.Select(Function(m) m.measurementunitname))
    End Sub

    <Fact>
    Public Sub StoreIsBuiltWithAislesAndSectionsReadInShoppingOrderAndDeleted()
        Dim sh = AddStore("Corner shop")
        ' Laid out as MtnShop.UpdateAislesSections saves it: a section before any aisle, an aisle
        ' with a section, and an aisle without sections.
        Dim bakeryid = AddSection(sh, "Bakery", -1, 1)
        ' Shopping sequences 1 to 4 fix the read order: Bakery, Aisle 1, Apples, Aisle 2.
        Dim fruitid = AddAisle(sh, "Aisle 1", 2)
        Dim applesid = AddSection(sh, "Apples", fruitid, 3)
        Dim emptyid = AddAisle(sh, "Aisle 2", 4)

        ' With True, the aisle rows (rectype 0) come back mixed with the section rows (rectype 1)
        ' in shopping order, and stmsg stays empty on success.
        Assert.True(sh.ReadStoreSections(sh.storeid, True))
        Assert.Equal("", sh.stmsg)
        Assert.Equal({"1 Bakery", "0 Aisle 1", "1 Apples", "0 Aisle 2"},
                     sh.storesectionslist.Select(Function(s) s.rectype & " " & If(s.rectype = 0, s.storeislename, s.sectionname)))
        Assert.Equal({bakeryid, applesid}, sh.storesectionslist.Where(Function(s) s.rectype = 1).Select(Function(s) s.storesectionid))
        ' With False, only the two section rows come back.
        Assert.True(sh.ReadStoreSections(sh.storeid, False))
        Assert.Equal(2, sh.storesectionslist.Count)

        ' Renames Aisle 2 to Aisle 9 and moves it to the front of the shopping order.
        sh.storesectionrec = New Shop.StoreSection With {.storeisleid = emptyid, .storeislename = "Aisle 9", .shoppingsequence = 1}
        Assert.True(sh.UpdateStoreAisle())
        ' Moves Bakery into Aisle 9 and renames it Bread, which gives the order checked at the end
        ' of this test.
        sh.storesectionrec = New Shop.StoreSection With {.storesectionid = bakeryid, .storeisleid = emptyid, .sectionname = "Bread", .shoppingsequence = 2}
        Assert.True(sh.UpdateStoreSection())
        sh.storename = "Big shop"
        sh.homeind = 0
        ' The renamed store also loses its home mark, which leaves Supermarket as the only home
        ' store.
        Assert.True(sh.UpdateStoreDb())
        Assert.True(Shop.ReadAllStores())
        Assert.Equal({"Big shop", "Supermarket"}, Shop.storelist.Select(Function(s) s.storename))
        ' With no home store left, the first store becomes home.
        Shop.storelist(1).homeind = 0
        ' Clearing Supermarket's mark leaves no home store, so the next ReadAllStores picks one.
        Assert.True(Shop.storelist(1).UpdateStoreDb() AndAlso Shop.ReadAllStores())
        ' The home store taken is the first one listed, Big shop.
        Assert.Equal(sh.storeid, Shop.homeshopid)
        Assert.True(sh.ReadStoreSections(sh.storeid, True))
        Assert.Equal({"Aisle 9", "Bread", "Aisle 1", "Apples"},
                     sh.storesectionslist.Select(Function(s) If(s.rectype = 0, s.storeislename, s.sectionname)))

        ' Sections go before their aisles, and the store's ingredient locations go before the
        ' store.
        Assert.True(sh.DeleteStoreSection(applesid) AndAlso sh.DeleteStoreSection(bakeryid))
        Assert.True(sh.DeleteStoreAisle(fruitid) AndAlso sh.DeleteStoreAisle(emptyid))
        Assert.True(sh.DeleteStoreIngredientLocations() AndAlso sh.DeleteStore())
        Assert.True(Shop.ReadAllStores())
        Assert.Equal({"Supermarket"}, Shop.storelist.Select(Function(s) s.storename))
    End Sub

    <Fact>
    Public Sub IngredientLocationIsMovedBetweenSections()
        Dim sh = AddStore("Corner shop")
        ' Each StoreSection object carries only its id, which is all the location calls below use.
        Dim section1 As New Shop.StoreSection With {.storesectionid = AddSection(sh, "Dairy", -1, 1)}
        Dim section2 As New Shop.StoreSection With {.storesectionid = AddSection(sh, "Fridge", -1, 2)}
        Dim cheese = AddIngredient("cheese", "cheese")
        section1.sectioningredientlist = New ObjectModel.ObservableCollection(Of Shop.StoreSection.StoreSectionIngredient) From {
            New Shop.StoreSection.StoreSectionIngredient With {.ingredientid = cheese.ingredientid, .storesectionid = section1.storesectionid}}
        ' The location rows are written under the store id that is passed in.
        Assert.True(section1.InsertNewLocations(sh.storeid))
        ' The result is the number of ingredients placed in the section, so 0 means the section is
        ' empty.
        Assert.Equal(1, sh.CanSectionDelete(section1.storesectionid))

        ' As mveingLocs moves an ingredient from one section to the other.
        Assert.True(section1.ReadSelectedIngredientLocations())
        Dim si = section1.sectioningredientlist.Single
        Assert.Equal("cheese", si.ingredientname)
        ' The move changes one row and returns True; repeating the same move changes nothing and
        ' returns False.
        Assert.True(section2.UpdateIngredientLocation(si))
        Assert.False(section2.UpdateIngredientLocation(si))
        Assert.True(section2.ReadSelectedIngredientLocations())
        Assert.Equal(cheese.ingredientid, section2.sectioningredientlist.Single.ingredientid)
        Assert.Equal(0, sh.CanSectionDelete(section1.storesectionid))
        Assert.Equal(1, sh.CanSectionDelete(section2.storesectionid))
        ' The count is per store: cheese is still one ingredient placed in this shop.
        Assert.Equal(1, sh.GetIngredientCount())
        Assert.True(cheese.ReadIngredientLocations(cheese.ingredientid))
        ' The ingredient's own location list now shows the new section.
        Assert.Equal("Fridge", cheese.ingredientlocationlist.Single.sectionname)
    End Sub

    Private Shared Function AddStore(name As String) As Shop
        ' InsertStoreDb(True) returns the rows inserted, and GetStoreId then fills in storeid by
        ' looking up the name.
        Dim sh As New Shop With {.storename = name}
        Assert.Equal(1, sh.InsertStoreDb(True))
        Assert.True(sh.GetStoreId())
        Return sh
    End Function

    Private Shared Function AddAisle(sh As Shop, name As String, seq As Integer) As Integer
        ' storesectionrec is the store's working record: the insert reads from it and
        ' GetStoreAisleId writes the new id back into it, so the two calls must run in this order.
        sh.storesectionrec = New Shop.StoreSection With {.storeislename = name, .shoppingsequence = seq}
        Assert.True(sh.InsertStoreAisle() AndAlso sh.GetStoreAisleId())
        Return sh.storesectionrec.storeisleid
    End Function

    Private Shared Function AddSection(sh As Shop, name As String, isleid As Integer, seq As Integer) As Integer
        ' Works like AddAisle, with GetStoreSectionId filling storesectionid in the same shared
        ' record.
        sh.storesectionrec = New Shop.StoreSection With {.sectionname = name, .storeisleid = isleid, .shoppingsequence = seq}
        Assert.True(sh.InsertStoreSection() AndAlso sh.GetStoreSectionId())
        Return sh.storesectionrec.storesectionid
    End Function

End Class
