Imports System.Data.OleDb
Imports cyreTia
Imports Xunit

''' <summary>
''' Checks that the database that DbTest creates and migrates is already at the current version and
''' holds each saved query that the program calls. The called array lists the query names as the
''' program spells them. The test drops each name in turn, so a missing query makes its DROP fail,
''' and since the database belongs to this test alone, dropping everything does no harm. It also
''' checks the seeded meal types, the General category and the single home store.
''' </summary>
Public Class MigrateTests
    Inherits DbTest

    ' Every saved query the program calls, spelled as the code spells it.
    Private Shared ReadOnly called As String() = {
        " ReadBulkRecipes", "DeleteCategory", "DeleteCi", "DeleteCookingInstructions",
        "DeleteImportTranslation", "DeleteIngredient", "DeleteIngredientImportTranslation",
        "DeleteIngredientLocations", "DeleteIngredientShoppingListItem", "DeleteMealRecipes",
        "DeleteMeasurementUnit", "DeleteMenu", "DeleteMenuMeals", "DeleteRecipeCategories",
        "DeleteRecipeHeader", "DeleteRecipeIngredients", "DeleteRecipeMethods", "DeleteRecipesInMenu",
        "DeleteShopIngredientLocations", "DeleteShoppingList", "DeleteShoppingListItems", "DeleteStore",
        "DeleteStoreIsle", "DeleteStoreSection", "DeleteTempRecipes", "DeleteTemplate",
        "DeleteTemplateMeals", "GetCategoryId", "GetCiId", "GetImportTranslationId",
        "GetImportTranslations", "GetIngredientId", "GetIngredientImportTranslationCount",
        "GetIngredientShoppingListCount", "GetMealId", "GetMeasurementUnitId", "GetMenuId", "GetRecipeId",
        "GetSectionIngredientCount", "GetShopIngredientLocationCount", "GetShoppingListId", "GetStoreId",
        "GetStoreIsleId", "GetStoreSectionId", "GetTemplateId", "IngredientRecipesCount", "InsertCiHeader",
        "InsertCookingInstructions", "InsertImportTranslation", "InsertIngredientLocation",
        "InsertMealRecipe", "InsertMenu", "InsertMenuMeal", "InsertNewCategory", "InsertNewIngredient",
        "InsertNewMeasurementUnit", "InsertRecipeCategories", "InsertRecipeHeader",
        "InsertRecipeIngredient", "InsertRecipeMethod", "InsertShoppingList", "InsertShoppingListItems",
        "InsertStore", "InsertStoreIsle", "InsertStoreSection", "InsertTempRecipe", "InsertTemplate",
        "InsertTemplateMeal", "MeasurementUnitRecipeCount", "ReadAllIngredients",
        "ReadAllMeasurementUnits", "ReadAllShoppingLists", "ReadAllStores", "ReadCIHeaders",
        "ReadCategories", "ReadDBMenuRec", "ReadDatabaseVersion", "ReadIngredientLocations",
        "ReadIngredientSection", "ReadMealRecipeMethods", "ReadMealRecipes", "ReadMealTypes",
        "ReadMenuShoppingListIngredients", "ReadMenus", "ReadRecipeCategories", "ReadRecipeHeader",
        "ReadRecipeIngredients", "ReadRecipeMethods", "ReadRecipeNames", "ReadSelectedCookingInstructions",
        "ReadSelectedIngredientLocations", "ReadSelectedStoreSections", "ReadShoppingListIngredients",
        "ReadShoppingListItems", "ReadTemplateCategoryCount", "ReadTemplateMeals", "ReadTemplates",
        "RecipeInCookingInstructions", "RecipeMenuCount", "RecipeTemplateMealCount",
        "RecipesByIngredient1", "RecipesByIngredient2", "RecipesByIngredient3", "UpdateCategory",
        "UpdateCiHeader", "UpdateDatabaseVersion", "UpdateImportTranslation", "UpdateImportTranslationId",
        "UpdateIngredient", "UpdateIngredientLocation", "UpdateMeasurementUnit", "UpdateMenu",
        "UpdateRecipeHeader", "UpdateRecipeIngredient", "UpdateRecipeLastUsed", "UpdateShoppingList",
        "UpdateShoppingListItem", "UpdateStore", "UpdateStoreIsle", "UpdateStoreSection", "UpdateTemplate"}

    <Fact>
    Public Sub NewDatabaseIsUpgradedAndHoldsEveryCalledQuery()
        ' The base class made the database and ran CheckVersion (1) and UpgradeDb (True).
        Assert.Equal(0, New Migrate().CheckVersion())
        ' The current version is a Single, so the expected value is written as 2.1F.
        Assert.Equal(2.1F, Migrate.currentdbversion)
        Assert.True(MealType.ReadMealTypes())
        ' The migrated database seeds six meal types.
        Assert.Equal(6, MealType.mealtypelist.Count)
        Assert.Equal("General", Recipes.categorieslist(0).categoriesname)
        ' One store, marked home, which the start takes when the home store setting names none.
        Assert.True(Shop.ReadAllStores())
        ' The seeded store is marked home, and ReadAllStores makes it the home shop.
        Assert.Equal(1, Shop.storelist.Single.homeind)
        Assert.Equal(Shop.storelist.Single.storeid, Shop.homeshopid)
        ' Dropping a saved query fails when it does not exist; the database is thrown away after.
        For Each name In called
            ' Trim removes the leading space that the list keeps in " ReadBulkRecipes"; a DROP
            ' affects no rows, so 0 is expected.
            Assert.Equal(0, New OleDbCommand("DROP PROCEDURE " & name.Trim, DbCommon.conn).ExecuteNonQuery())
        Next
    End Sub

End Class
