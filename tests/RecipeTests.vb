Imports System.Data
Imports System.Data.OleDb
Imports cyreTia
Imports Xunit

''' <summary>
''' Builds ingredients, units and recipes through the DbTest helpers, saves them, then reads them
''' back, either on fresh objects or through raw OleDb adapters on DbCommon.conn. Some reads fill
''' shared lists, such as MeasurementUnit, Ingredient and RecipeNames, so those loads come after the
''' saves they must see. Deletes and replacements follow a set order: references to a recipe or
''' ingredient are moved or removed first, and the owning row goes last.
''' </summary>
Public Class RecipeTests
    Inherits DbTest

    ''' <summary>
    ''' The test sets none of the header values, methods or category asserted below, so they are the
    ''' ones the recipe receives when AddRecipe saves it.
    ''' </summary>
    <Fact>
    Public Sub RecipeIsInsertedReadUpdatedAndDeleted()
        Dim egg = AddIngredient("egg", "eggs")
        Dim milk = AddIngredient("milk", "milk")
        Dim cup = AddUnit("cup", "cups")
        ' pluralind = 1 makes the name read back in plural form, which is why the first entry is
        ' expected as "eggs".
        Dim eggs = Item(egg, "2")
        eggs.pluralind = 1
        eggs.preparation = "beaten"
        Dim re = AddRecipe("Omelette", eggs, Item(milk, "1 ½", cup))

        ' Only the id is copied, so every value asserted afterwards comes from the database and
        ' not from the object AddRecipe returned.
        Dim rd As New Recipes With {.recipeheader = New Recipes.RecipeHead With {.recipeid = re.recipeheader.recipeid}}
        Assert.True(rd.ReadRecipeComponents(), DbCommon.dberrormsg)
        Assert.True(rd.ReadRecipeCategories(rd.recipeheader.recipeid))
        With rd.recipeheader
            Assert.Equal("Omelette", .recipename)
            Assert.Equal(14, .frequency)
            Assert.Equal(New Date(2024, 1, 2), .lastused)
            Assert.Equal(4, .numberofpeople)
            Assert.Equal(20.0F, .cookingtime)
            Assert.Equal("Book p.12", .hardcopylocation)
            Assert.Null(.imagesource)
        End With
        Assert.Equal(3, rd.recipeingredientlist.Count)
        Assert.Equal("eggs", rd.recipeingredientlist(0).ingredientname)
        Assert.Equal("beaten", rd.recipeingredientlist(0).preparation)
        ' The typed mixed number comes back in the same fraction form, so the quantity survives
        ' conversion to a number and back.
        Assert.Equal("1 ½", rd.recipeingredientlist(1).quantity)
        Assert.Equal("cup", rd.recipeingredientlist(1).measurementunitname)
        ' Sequence is the 1-based position in the list given to AddRecipe: milk was second, so 2.
        Assert.Equal(2, rd.recipeingredientlist(1).ingredientsequence)
        Assert.Equal(2, rd.recipemethodlist.Count)
        Assert.Equal("Mix", rd.recipemethodlist(0).description)
        Assert.Equal(15.0F, rd.recipemethodlist(0).cookingtime)
        Assert.Equal("General", rd.recipecategories.Single.categoriesname)

        rd.recipeheader.recipename = "Cheese omelette"
        rd.recipeheader.numberofpeople = 0
        ' Returns the number of rows changed, and 1 means only this recipe was updated; zero
        ' people is stored as 0 and not dropped.
        Assert.Equal(1, rd.UpdateRecipeHeader())
        rd.recipeingredientlist.RemoveAt(0)
        ' Ingredients are replaced wholesale: all stored rows are deleted, then the in-memory list
        ' is written again, and AndAlso skips the insert if the delete fails.
        Assert.True(rd.DeleteRecipeIngredients() AndAlso rd.InsertRecipeIngredients())
        Assert.True(rd.ReadRecipeComponents())
        Assert.Equal("Cheese omelette", rd.recipeheader.recipename)
        Assert.Equal(0, rd.recipeheader.numberofpeople)
        Assert.Equal("milk", rd.recipeingredientlist(0).ingredientname)
        ' With eggs removed, milk is first in the list and is saved as 1, so the insert numbers
        ' rows by their current list position.
        Assert.Equal(1, rd.recipeingredientlist(0).ingredientsequence)

        ' No template, menu or cooking instruction refers to the recipe, the condition under which
        ' it is removed here.
        Assert.Equal(0, rd.IsRecipeInTemplate())
        Assert.Equal(0, rd.IsRecipeInMenu())
        Assert.Equal(0, rd.RecipeInCookingInstructions())
        ' Methods, ingredients and categories go before the header, so no child rows are left
        ' pointing at a removed recipe id.
        Assert.True(rd.DeleteRecipeMethods() AndAlso rd.DeleteRecipeIngredients() AndAlso rd.DeleteRecipeCategories())
        Assert.True(rd.DeleteRecipeHeader())
        ' Once the header is gone, both the read and a second delete return False.
        Assert.False(rd.ReadRecipeHeader(rd.recipeheader))
        Assert.False(rd.DeleteRecipeHeader())
    End Sub

    <Fact>
    Public Sub QuantityIsScaledAndMovesUnitUpOrDown()
        Dim tbsp = AddUnit("tbsp", "tbsps")
        ' tsp goes up to tbsp at 3 to 1; the down link on tbsp can only be set after this insert
        ' gives tsp its id.
        Dim tsp As New MeasurementUnit With {.measurementunitname = "tsp", .measurementunitplural = "tsps",
            .sourceqtyup = "3", .muupid = tbsp.measurementunitid, .targetqtyup = "1"}
        Assert.True(tsp.InsertNewMeasurementUnit() > 0)
        tbsp.sourceqtydown = "1"
        tbsp.mudownid = tsp.measurementunitid
        tbsp.targetqtydown = "3"
        Assert.Equal(1, tbsp.UpdateExistingMeasurementUnit())
        Dim re = AddRecipe("Dressing", Item(AddIngredient("oil", "oil"), "2", tsp), Item(AddIngredient("vinegar", "vinegar"), "1", tbsp))
        ' Reloaded after both units are saved, so the shared unit list holds both links before any
        ' conversion runs.
        Assert.True(MeasurementUnit.ReadMeasurementUnits())
        Assert.True(re.ReadRecipeIngredients(re.recipeheader, re.recipeingredientlist))

        Dim oil = re.recipeingredientlist(0)
        ' 2 tsp scaled by 2 gives 4 tsp, and via the up link 4 × 1 / 3 ≈ 1.333, shown as 1 ⅓ tbsp.
        Recipes.ConvertToNewQuantity(oil, 2)
        Assert.Equal("1 ⅓", oil.quantity)
        Assert.Equal("tbsp", oil.measurementunitname)
        Dim vinegar = re.recipeingredientlist(1)
        ' 1 tbsp halved gives 0.5 tbsp, and via the down link 0.5 × 3 / 1 = 1.5, shown as 1 ½ tsp.
        Recipes.ConvertToNewQuantity(vinegar, 0.5)
        Assert.Equal("1 ½", vinegar.quantity)
        Assert.Equal("tsp", vinegar.measurementunitname)
    End Sub

    <Fact>
    Public Sub RecipeListsAndRecipesByIngredient()
        Dim egg = AddIngredient("egg", "eggs")
        Dim milk = AddIngredient("milk", "milk")
        Dim flour = AddIngredient("flour", "flour")
        Dim pancake = AddRecipe("Pancakes", Item(egg, "2"), Item(milk, "1"), Item(flour, "1"))
        AddRecipe("Boiled egg", Item(egg, "1"))

        Dim bulk As New BulkRecipe
        Assert.True(bulk.ReadRecipeList())
        ' The bulk list comes back ordered by recipe name, so "Boiled egg" precedes "Pancakes"
        ' although it was added second.
        Assert.Equal({"Boiled egg", "Pancakes"}, bulk.bulkrecipelist.Select(Function(b) b.recipename))
        Assert.Equal(30.0F, bulk.bulkrecipelist(0).prepcooktime)
        Assert.Equal(4, bulk.bulkrecipelist(0).numberofpeople)
        Assert.True(RecipeNames.ReadRecipeNames())
        Assert.Equal("General", RecipeNames.recipenamelist(1).categoriesname)
        Assert.Equal(New Date(2024, 1, 2), RecipeNames.recipenamelist(1).lastused)

        Dim rbi As New RecipeByIngredient
        ' In each successful call the first argument equals the number of ids passed; one egg id
        ' finds both recipes. With "4" and one id the last call returns False.
        Assert.True(rbi.ReadRecipes("1", {egg.ingredientid}))
        Assert.Equal(2, rbi.recipelist.Count)
        ' With egg and milk, only Pancakes qualifies, because Boiled egg has no milk.
        Assert.True(rbi.ReadRecipes("2", {egg.ingredientid, milk.ingredientid}))
        Assert.Equal(pancake.recipeheader.recipeid, rbi.recipelist.Single.recipeid)
        ' Salt is in no recipe, so the result is empty, yet the call still reports success.
        Assert.True(rbi.ReadRecipes("3", {egg.ingredientid, flour.ingredientid, AddIngredient("salt", "salt").ingredientid}))
        Assert.Empty(rbi.recipelist)
        Assert.False(rbi.ReadRecipes("4", {egg.ingredientid}))
    End Sub

    <Fact>
    Public Sub IngredientIsReplacedInRecipesShoppingListsAndTranslations()
        Dim egg = AddIngredient("egg", "eggs")
        Dim duck = AddIngredient("duck egg", "duck eggs")
        AddRecipe("Boiled egg", Item(egg, "1"))
        AddRecipe("Fried egg", Item(egg, "1"))
        Dim sl As New ShoppingList With {.slistname = "Week", .slistdate = New Date(2024, 3, 4)}
        Assert.Equal(1, sl.InsertShoppingListDb())
        ' The insert returns a row count and not the new id, so the id is looked up by name and
        ' date before items can be attached.
        sl.slistid = ReadId("GetShoppingListId", "SListId", sl.slistname, sl.slistdate)
        sl.shoppingitemslist = New ObjectModel.ObservableCollection(Of ShoppingList.ShoppingItem) From {
            New ShoppingList.ShoppingItem With {.ingredientid = egg.ingredientid}}
        Assert.True(sl.InsertShoppingListItems())
        Dim it As New ImportTrans.ImportTranslations With {.source = "WW", .mwfield = "Ingredient", .importname = "egg", .ingredientid = egg.ingredientid}
        Assert.Equal(1, New ImportTrans().InsertImportTranslation(it))

        ' As RepIng.ReplaceIngredient does it.
        Dim rbi As New RecipeByIngredient
        Assert.True(rbi.ReadRecipes("1", {egg.ingredientid}))
        For Each r In rbi.recipelist
            Assert.True(rbi.UpdateRecipeIngredient(duck.ingredientid, r.recipeid, egg.ingredientid))
        Next
        ' Shopping list items and import translations are also pointed at the duck egg, so nothing
        ' refers to egg when it is deleted, locations first.
        Assert.True(rbi.UpdateShoppingListItem(duck.ingredientid, egg.ingredientid))
        Assert.True(rbi.UpdateImportTranslationId(duck.ingredientid, egg.ingredientid))
        Assert.True(egg.DeleteIngredientLocations() AndAlso egg.DeleteIngredientOnly())

        Assert.True(rbi.ReadRecipes("1", {duck.ingredientid}))
        Assert.Equal(2, rbi.recipelist.Count)
        Assert.Equal(0, New Category().GetIngredientRecipeCount(egg.ingredientid))
        Assert.Equal(1, sl.GetIngredientShoppingListCount(duck.ingredientid))
        Assert.Equal(1, New ImportTrans().GetIngredientImportTranslationCount(duck.ingredientid))
        Assert.True(Ingredient.ReadIngredients())
        Assert.Equal({"duck egg"}, Ingredient.ingredientlist.Select(Function(i) i.ingredientname))
    End Sub

    <Fact>
    Public Sub ExportReadsRecipesWithJetColumnNames()
        Dim cup = AddUnit("cup", "cups")
        Dim re = AddRecipe("Pancakes", Item(AddIngredient("milk", "milk"), "1", cup), Item(AddIngredient("egg", "eggs"), "2"))
        AddRecipe("Toast", Item(AddIngredient("bread", "bread"), "2"))
        ' TempRecipes is emptied and given only the Pancakes id, so every join below picks
        ' Pancakes and leaves Toast out.
        Dim cs As New OleDbCommand("DeleteTempRecipes", DbCommon.conn) With {.CommandType = CommandType.StoredProcedure}
        cs.ExecuteNonQuery()
        cs = New OleDbCommand("InsertTempRecipe", DbCommon.conn) With {.CommandType = CommandType.StoredProcedure}
        cs.Parameters.AddWithValue("@Recipe Id", re.recipeheader.recipeid)
        Assert.Equal(1, cs.ExecuteNonQuery())

        ' The statements of Export.ExportRecipe.
        Dim ds As New DataSet
        Dim conn = DbCommon.conn
        Dim recipes, rings, rmethods, ingredients, mu As OleDbDataAdapter
        ' SELECT * over a join returns RecipeId from both tables; clashing columns come back with
        ' the table name, such as Recipes.RecipeId, while unique ones like RecipeName keep the
        ' bare name.
        recipes = New OleDbDataAdapter("SELECT * FROM Recipes INNER JOIN TempRecipes ON Recipes.RecipeId=TempRecipes.RecipeId", conn)
        rings = New OleDbDataAdapter("SELECT * FROM RecipeIngredients INNER JOIN TempRecipes ON TempRecipes.RecipeId=RecipeIngredients.RecipeId", conn)
        rmethods = New OleDbDataAdapter("SELECT * FROM RecipeMethods INNER JOIN TempRecipes ON TempRecipes.RecipeId=RecipeMethods.RecipeId", conn)
        ' DISTINCT folds repeats when one ingredient or unit appears in several recipe ingredient
        ' rows.
        ingredients = New OleDbDataAdapter("SELECT DISTINCT * FROM Ingredients INNER JOIN (TempRecipes INNER JOIN RecipeIngredients ON TempRecipes.RecipeId=RecipeIngredients.RecipeId)ON Ingredients.IngredientId=RecipeIngredients.IngredientId", conn)
        mu = New OleDbDataAdapter("SELECT DISTINCT * FROM MeasurementUnits INNER JOIN (TempRecipes INNER JOIN RecipeIngredients ON TempRecipes.RecipeId=RecipeIngredients.RecipeId)ON MeasurementUnits.MeasurementUnitId=RecipeIngredients.MeasurementUnitId", conn)
        recipes.Fill(ds, "Recipes")
        rings.Fill(ds, "RecipeIngredients")
        rmethods.Fill(ds, "RecipeMethods")
        ingredients.Fill(ds, "Ingredients")
        mu.Fill(ds, "MeasurementUnits")

        Dim r = ds.Tables("Recipes").Rows.Cast(Of DataRow).Single
        Assert.Equal(re.recipeheader.recipeid, CInt(r("Recipes.RecipeId")))
        Assert.Equal("Pancakes", CStr(r("RecipeName")))
        Assert.Equal(2, ds.Tables("RecipeIngredients").Rows.Count)
        ' Only milk has a unit, and the egg row's MeasurementUnitId is null.
        Dim ri = ds.Tables("RecipeIngredients").Select("MeasurementUnitId IS NOT NULL").Single
        Assert.Equal(re.recipeheader.recipeid, CInt(ri("RecipeIngredients.RecipeId")))
        Assert.Equal(cup.measurementunitid, CInt(ri("MeasurementUnitId")))
        ' Quantity is stored as a number: the 1 typed for milk reads back as 1.0.
        Assert.Equal(1.0F, CSng(ri("Quantity")))
        Assert.Equal("Mix", CStr(ds.Tables("RecipeMethods").Rows(0)("Description")))
        Assert.Equal(re.recipeheader.recipeid, CInt(ds.Tables("RecipeMethods").Rows(0)("RecipeMethods.RecipeId")))
        Assert.Equal({"egg", "milk"}, ds.Tables("Ingredients").Rows.Cast(Of DataRow).Select(Function(x) CStr(x("IngredientName"))).OrderBy(Function(x) x))
        Assert.True(ds.Tables("Ingredients").Columns.Contains("Ingredients.IngredientId"))
        Dim m = ds.Tables("MeasurementUnits").Rows.Cast(Of DataRow).Single
        Assert.Equal(cup.measurementunitid, CInt(m("MeasurementUnits.MeasurementUnitId")))
        Assert.Equal("cups", CStr(m("MeasurementUnitPlural")))
        ' Cup was added with no up-conversion, so MuUp is DBNull.
        Assert.IsType(Of DBNull)(m("MuUp"))
    End Sub

End Class
