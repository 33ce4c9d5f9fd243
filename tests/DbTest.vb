Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports cyreTia
Imports Xunit

' All database tests share the one connection DbCommon.conn, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the database tests. Each test gets a new database in its own temporary folder, made the
''' way the program makes one: schema script, then Migrate up to the current version. The start
''' lists are loaded as the program loads them. The folder is removed afterwards.
''' </summary>
Public MustInherit Class DbTest
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Protected Sub New()
        Directory.CreateDirectory(folder)
        DbCommon.dbfullpath = Path.Combine(folder, "MenuWiz.accdb")
        DbCommon.conn.ConnectionString = DbCommon.initconnectionstring & DbCommon.dbfullpath
        DbCommon.conn.Open()
        Assert.True(DbCommon.CreateDatabase(), DbCommon.dberrormsg)
        DbCommon.versioninfo = New Version(1, 0)
        Dim mg As New Migrate
        Assert.Equal(1, mg.CheckVersion())
        Assert.True(mg.UpgradeDb())
        Assert.True(New Category().ReadCategories())
        Assert.True(Ingredient.ReadIngredients())
        Assert.True(MeasurementUnit.ReadMeasurementUnits(), DbCommon.msg)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DbCommon.conn.Close()
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>Runs a saved query the way the window code does and returns the first row's column.</summary>
    Protected Shared Function ReadId(query As String, column As String, ParamArray values() As Object) As Integer
        Dim cm As New OleDbCommand(query, DbCommon.conn)
        For Each v In values
            cm.Parameters.AddWithValue("@p", v)
        Next
        cm.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = cm.ExecuteReader()
        DbCommon.rdr.Read()
        Return DbCommon.rdr(column)
    End Function

    Protected Shared Function AddIngredient(name As String, plural As String, Optional shoppinglist As Integer = 0) As Ingredient
        Dim ing As New Ingredient With {.ingredientname = name, .plural = plural, .appearsinshoppinglist = shoppinglist}
        Assert.True(ing.InsertNewIngredient() > 0)
        Return ing
    End Function

    Protected Shared Function AddUnit(name As String, plural As String) As MeasurementUnit
        Dim mu As New MeasurementUnit With {.measurementunitname = name, .measurementunitplural = plural}
        Assert.True(mu.InsertNewMeasurementUnit() > 0)
        Return mu
    End Function

    Protected Shared Function Item(ing As Ingredient, quantity As String, Optional mu As MeasurementUnit = Nothing) As Recipes.RecipeIngredient
        Return New Recipes.RecipeIngredient With {.ingredientid = ing.ingredientid, .ingredientname = ing.ingredientname,
            .quantity = quantity, .measurementunitid = If(mu Is Nothing, 0, mu.measurementunitid)}
    End Function

    ''' <summary>Inserts a recipe in the order MtnRecipes.InsertNewRecipe uses, in the first category.</summary>
    Protected Shared Function AddRecipe(name As String, ParamArray items() As Recipes.RecipeIngredient) As Recipes
        Dim re As New Recipes
        re.recipeheader = New Recipes.RecipeHead With {.recipename = name, .frequency = 14, .lastused = New Date(2024, 1, 2),
            .numberofpeople = 4, .preparationtime = 10, .cookingtime = 20, .hardcopylocation = "Book p.12"}
        re.recipemethodlist = New ObservableCollection(Of Recipes.RecipeMethod) From {
            New Recipes.RecipeMethod With {.description = "Mix", .preparationtime = 5, .cookingtime = 15}, New Recipes.RecipeMethod}
        re.recipeingredientlist = New ObservableCollection(Of Recipes.RecipeIngredient)(items)
        re.recipeingredientlist.Add(New Recipes.RecipeIngredient)
        re.recipecategories = New ObservableCollection(Of Recipes.Categories) From {Recipes.categorieslist(0)}
        Assert.Equal(1, re.InsertRecipeHeader())
        re.recipeheader.recipeid = ReadId("GetRecipeId", "RecipeId", name)
        Assert.True(re.InsertRecipeMethods())
        Assert.True(re.InsertRecipeIngredients())
        Assert.True(re.InsertRecipeCategories(), DbCommon.dberrormsg)
        Return re
    End Function

End Class
