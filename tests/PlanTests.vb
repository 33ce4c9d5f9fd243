Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports cyreTia
Imports Xunit

''' <summary>
''' Tests the planning features (templates, menus, cooking instructions, shopping lists and import
''' translations) on a fresh database. Recipes come from DbTest.AddRecipe, and AddMenu lays out a
''' three-day menu with one Dinner on day 2, inserted in this order: header, meals, meal recipes,
''' last-used dates. Ids made by an insert are read back with ReadId or a Get*Id call before any
''' child rows are saved under them. Static lists such as mwTemplates.templatelist,
''' mwMenus.menulist, CookIns.cooklist and ShoppingList.slist show the stored state after each read
''' or delete.
''' </summary>
Public Class PlanTests
    Inherits DbTest

    ''' <summary>
    ''' Every date here counts from this start: the day-2 dinner falls on 5 March, which shows up as
    ''' 05/03 on the shopping list.
    ''' </summary>
    Private ReadOnly start As New Date(2024, 3, 4)

    <Fact>
    Public Sub TemplateIsInsertedWithMealsAndReadBack()
        ' AddRecipe files Porridge under the General category, which this test's category entry
        ' also uses.
        Dim re = AddRecipe("Porridge", Item(AddIngredient("oats", "oats"), "1"))
        Dim general = Recipes.categorieslist(0).categoriesid
        Dim t As New mwTemplates With {.templatename = "Two days", .numberofdays = 2}
        Assert.Equal(1, t.InsertTemplateDb())
        ' InsertTemplateDb returns only a row count, so the id is looked up by the template name.
        t.templateid = ReadId("GetTemplateId", "TemplateId", t.templatename)
        ' Day, meal type, then the recipe or category entries of that meal (MealType ids 1 and 5).
        t.templatemeallist = New ObservableCollection(Of TemplateMeal) From {
            New TemplateMeal With {.templatetype = 0, .itemid = 1},
            New TemplateMeal With {.templatetype = 1, .itemid = 1},
            New TemplateMeal With {.templatetype = 2, .itemid = re.recipeheader.recipeid},
            New TemplateMeal With {.templatetype = 1, .itemid = 5},
            New TemplateMeal With {.templatetype = 3, .itemid = general}}
        ' The rows are stored under the id that is passed in.
        Assert.True(t.InsertTemplateMeals(t.templateid))

        Assert.True(t.ReadTemplates())
        Dim rd = mwTemplates.templatelist.Single
        Assert.Equal({"Two days", "2"}, {rd.templatename, rd.numberofdays.ToString})
        Assert.True(rd.ReadTemplateMeals(), rd.templatemsg)
        ' Five rows go in and six come back: the Day 2 row is added on reading for the second day,
        ' which has no meals, and each itemid is turned into a meal type, recipe or category name.
        Assert.Equal({"Day 1", "Breakfast", "Porridge", "Dinner", "General", "Day 2"}, rd.templatemeallist.Select(Function(m) m.itemname))
        Assert.Equal({0, 1, 2, 1, 3, 0}, rd.templatemeallist.Select(Function(m) m.templatetype))
        ' One template entry refers to the General category.
        Assert.Equal(1, t.ReadTemplateCategoryCount(general))
        Assert.Equal(1, re.IsRecipeInTemplate())

        t.templatename = "Weekend"
        Assert.True(t.UpdateTemplateDb())
        Assert.True(t.DeleteTemplateMeals() AndAlso t.DeleteTemplate())
        ' Once the template is deleted, an update finds no row and returns False.
        Assert.False(t.UpdateTemplateDb())
        Assert.True(t.ReadTemplates())
        Assert.Empty(mwTemplates.templatelist)
    End Sub

    <Fact>
    Public Sub MenuIsInsertedReadBackFlattenedAndGivesItsShoppingIngredients()
        Dim cup = AddUnit("cup", "cups")
        ' Salt is added with appearsinshoppinglist 2, so it is left out of the menu's shopping
        ' ingredients; milk keeps the default of 0.
        Dim re = AddRecipe("Pancakes", Item(AddIngredient("milk", "milk"), "2", cup), Item(AddIngredient("salt", "salt", 2), "1"))
        Dim bm = AddMenu(re)

        Assert.True(mwMenus.ReadMenus())
        Dim rd = mwMenus.menulist.Single
        Assert.Equal({"Week", "3", "2", "1"}, {rd.menuname, rd.numberofdays.ToString, rd.numberofpeople.ToString, rd.sourcetype.ToString})
        Assert.Equal(start, rd.startdate)
        Assert.True(rd.ReadMenuMeals())
        ' The view list is rebuilt from the stored meals as day, day, meal, recipe, day, matching
        ' the levels AddMenu saved.
        rd.BuildMenuList(rd.numberofdays, rd.startdate)
        Assert.Equal({0, 0, 1, 2, 0}, rd.MenuViewlist.Select(Function(v) v.listlevel))
        Assert.Equal({"Dinner", "Pancakes"}, rd.MenuViewlist.Skip(2).Take(2).Select(Function(v) v.itemname))
        ' The recipe row carries the recipe header's hard-copy location that AddRecipe set.
        Assert.Equal("Book p.12", rd.MenuViewlist(3).hardcopylocation)
        Assert.Equal(1, re.IsRecipeInMenu())
        Dim rr As New Recipes With {.recipeheader = New Recipes.RecipeHead With {.recipeid = re.recipeheader.recipeid}}
        Assert.True(rr.ReadRecipeHeader(rr.recipeheader))
        ' UpdateRecipeLastUsed in AddMenu replaced the 2 January date with the dinner's date, 5
        ' March.
        Assert.Equal(start.AddDays(1), rr.recipeheader.lastused)

        ' Only ingredients that appear in shopping lists (0) come from the menu.
        Dim sl As New ShoppingList With {.menurec = rd}
        ' The menu now serves 4, the same as AddRecipe's recipe, and the quantity below is the
        ' recipe's own 2 cup.
        rd.numberofpeople = 4
        Assert.True(sl.ReadMenuShoppingListIngredients(), sl.slmsg)
        ' The single candidate item is selected into sl.si before its recipe entries are read.
        sl.si = sl.newshoppingitemslist.Single
        Assert.Equal("milk", sl.si.ingredientname)
        Assert.True(sl.ReadShoppingListIngredients(), sl.slmsg)
        Dim sli = sl.shoppinglistingredients.Single
        ' The quantity is shown with its unit name, and the meal date as day/month.
        Assert.Equal({"Pancakes", "2 cup", "05/03"}, {sli.recipename, sli.quantity, sli.dateofmeal})

        Assert.True(rd.DeleteMenuDb(), rd.bmmsg)
        ' DeleteMenuDb also takes the menu out of the static list without a reload, and the recipe
        ' no longer counts as being in a menu.
        Assert.Empty(mwMenus.menulist)
        Assert.Equal(0, re.IsRecipeInMenu())
    End Sub

    <Fact>
    Public Sub CookingInstructionsAreStoredForAMenuMealAndListed()
        Dim re = AddRecipe("Stew", Item(AddIngredient("beef", "beef"), "1"))
        Dim bm = AddMenu(re)
        Dim ci As New CookIns
        ' AddMenu gave the Dinner row no id, so its itemid here is the meal id that
        ' InsertMenuMeals stored.
        ci.ciheaderrec = New CiHeader With {.cimenumealid = bm.MenuViewlist(2).itemid, .cimealname = "Dinner",
            .cimealdate = start.AddDays(1), .cinoserved = 4, .ciinitialstartoption = CookIns.startopt.startasplanned}
        ' The recipe's served count comes from the header's cinoserved of 4.
        Assert.True(ci.ReadMealRecipes(New Date(2024, 3, 5, 18, 30, 0)), ci.cimsg)
        Assert.Equal({"Stew", "4"}, {ci.mealnames.Single.recipename, ci.mealnames.Single.recipenoserved.ToString})
        Assert.True(ci.ReadMealRecipeMethods(), ci.cimsg)
        ' Only Mix comes back: AddRecipe's trailing blank step was not stored.
        Assert.Equal("Mix", ci.mealmethods.Single.description)

        Assert.True(ci.InsertCiHeader())
        Assert.True(ci.GetCiId())
        ' Only the first step names a recipe and is a checkpoint; the second keeps the defaults.
        For Each m In {New MealRecipeMethod With {.recipeid = re.recipeheader.recipeid, .description = "Brown the beef", .servetime = New Date(2024, 3, 5, 17, 0, 0), .checkpoint = 1},
                       New MealRecipeMethod With {.description = "Serve"}}
            ci.mealmethod = m
            Assert.True(ci.InsertCookingInstructions(4))
        Next
        Assert.True(ci.ReadSelectedCookingInstructions())
        Assert.Equal("", ci.cimsg)
        ' A step with no recipe reads back with no recipe name and checkpoint 0.
        Assert.Equal({"Stew", Nothing}, ci.mealmethods.Select(Function(m) m.recipename))
        Assert.Equal({1, 0}, ci.mealmethods.Select(Function(m) m.checkpoint))
        Assert.Equal(New Date(2024, 3, 5, 17, 0, 0), ci.mealmethods(0).servetime)
        Assert.Equal(1, re.RecipeInCookingInstructions())

        ci.ciheaderrec.ciinitialstartoption = CookIns.startopt.startnow
        Assert.True(ci.UpdateCiHeader())
        Assert.True(CookIns.CreateCookList())
        Dim h = CookIns.cooklist.Single
        ' The option startnow reads back as the number 3.
        Assert.Equal({"Dinner", "4", "3"}, {h.cimealname, h.cinoserved.ToString, h.ciinitialstartoption.ToString})
        Assert.Equal(start.AddDays(1), h.cimealdate)

        Assert.True(ci.DeleteCookingInstructions() AndAlso ci.DeleteCiHeader())
        Assert.True(CookIns.CreateCookList())
        Assert.Empty(CookIns.cooklist)
    End Sub

    <Fact>
    Public Sub MealRecipeMethodsComeBackInStoredOrder()
        ' The steps are saved as MtnRecipes.UpdateRecipe does; the first takes longest to prepare.
        Dim re = AddRecipe("Omelette", Item(AddIngredient("egg", "eggs"), "3"))
        ' The new first step takes longer to prepare (10) than Mix (5), yet the steps come back in
        ' stored order, not sorted by time.
        re.recipemethodlist.Insert(0, New Recipes.RecipeMethod With {.description = "Chop onion", .preparationtime = 10})
        ' The old steps are deleted before the list is inserted again.
        Assert.True(re.DeleteRecipeMethods() AndAlso re.InsertRecipeMethods())
        Dim ci As New CookIns
        ' The id of the menu's Dinner row selects the meal whose recipe steps are read.
        ci.ciheaderrec.cimenumealid = AddMenu(re).MenuViewlist(2).itemid
        Assert.True(ci.ReadMealRecipeMethods(), ci.cimsg)
        Assert.Equal({"Chop onion", "Mix"}, ci.mealmethods.Select(Function(m) m.description))
    End Sub

    <Fact>
    Public Sub ShoppingListIsStoredWithItemsAndSections()
        Dim sh As New Shop With {.storename = "Corner shop"}
        Assert.Equal(1, sh.InsertStoreDb(True))
        Assert.True(sh.GetStoreId())
        ' A section outside any aisle at sequence 3, which ReadIngredientSection reports for milk.
        sh.storesectionrec = New Shop.StoreSection With {.sectionname = "Dairy", .storeisleid = -1, .shoppingsequence = 3}
        Assert.True(sh.InsertStoreSection() AndAlso sh.GetStoreSectionId())
        Dim milk = AddIngredient("milk", "milk")
        milk.ingredientlocationlist = New ObservableCollection(Of IngredientLocation) From {
            New IngredientLocation With {.storeid = sh.storeid, .storesectionid = sh.storesectionrec.storesectionid}}
        Assert.True(milk.InsertIngredientLocations(milk.ingredientid))
        Dim soap = AddIngredient("soap", "soap")

        Dim sl As New ShoppingList With {.slistname = "Weekly", .slistdate = start, .slistregular = 1, .sliststoreid = sh.storeid}
        Assert.Equal(1, sl.InsertShoppingListDb())
        ' The list id is looked up by both name and date.
        sl.slistid = ReadId("GetShoppingListId", "SListId", sl.slistname, sl.slistdate)
        ' The soap item sets only its ingredient, so its quantity reads back as Nothing.
        sl.shoppingitemslist = New ObservableCollection(Of ShoppingList.ShoppingItem) From {
            New ShoppingList.ShoppingItem With {.ingredientid = milk.ingredientid, .defaultquantity = "2 l", .preferredbrand = "Acme", .isselected = 1, .origin = 1},
            New ShoppingList.ShoppingItem With {.ingredientid = soap.ingredientid}}
        Assert.True(sl.InsertShoppingListItems())

        Assert.True(ShoppingList.ReadAllShoppingLists())
        Dim rd = ShoppingList.slist.Single
        ' A list saved without a menu reads back with menu id 0.
        Assert.Equal({"Weekly", "1", "0"}, {rd.slistname, rd.slistregular.ToString, rd.slistmenuid.ToString})
        Assert.Equal(start, rd.slistdate)
        Assert.True(rd.ReadShoppingListItemsDB())
        ' The items are sorted by name here, so the checks do not depend on read order.
        Dim items = rd.newshoppingitemslist.OrderBy(Function(i) i.ingredientname).ToList
        Assert.Equal({"milk", "2 l", "Acme", "1", "1"}, {items(0).ingredientname, items(0).defaultquantity, items(0).preferredbrand, items(0).isselected.ToString, items(0).origin.ToString})
        Assert.Null(items(1).defaultquantity)
        Assert.Equal(1, rd.GetIngredientShoppingListCount(milk.ingredientid))

        rd.curstore = sh
        rd.ingredientrec = milk
        ' The section is looked up from curstore and ingredientrec.
        Assert.True(rd.ReadIngredientSection())
        Assert.Equal({"Dairy", "3"}, {rd.si.sectionname, rd.si.shoppingsequence.ToString})
        rd.ingredientrec = soap
        Assert.True(rd.ReadIngredientSection())
        ' Soap has no location in this store, so it gets the name Unknown and sequence 999.
        Assert.Equal({"Unknown", "999"}, {rd.si.sectionname, rd.si.shoppingsequence.ToString})

        rd.slistname = "Monthly"
        Assert.True(rd.UpdateShoppingListDb())
        ' Removing soap's item leaves a count of 0 for soap.
        Assert.True(rd.DeleteIngredientShoppingListItem(soap.ingredientid))
        Assert.Equal(0, rd.GetIngredientShoppingListCount(soap.ingredientid))
        Assert.True(rd.DeleteShoppingListDb())
        ' The delete also empties the static list, with no reload needed.
        Assert.Empty(ShoppingList.slist)
        Assert.True(ShoppingList.ReadAllShoppingLists())
        Assert.Empty(ShoppingList.slist)
    End Sub

    <Fact>
    Public Sub ShoppingListWithoutItemsIsSaved()
        ' As MtnShopList saves a new list before any item was added: its item list is Nothing.
        Dim sl As New ShoppingList With {.slistname = "Empty", .slistdate = start, .sliststoreid = 1}
        Assert.Equal(1, sl.InsertShoppingListDb())
        sl.slistid = ReadId("GetShoppingListId", "SListId", sl.slistname, sl.slistdate)
        ' The list's items are Nothing, and saving them still returns True.
        Assert.True(sl.InsertShoppingListItems())
        Assert.True(sl.ReadShoppingListItemsDB())
        Assert.Empty(sl.newshoppingitemslist)
    End Sub

    <Fact>
    Public Sub ImportTranslationsAreStoredReadUpdatedAndDeleted()
        Dim egg = AddIngredient("egg", "eggs")
        Dim cup = AddUnit("cup", "cups")
        Dim tr As New ImportTrans
        Dim ingtr As New ImportTrans.ImportTranslations With {.source = "WW", .mwfield = "Ingredient", .importname = "large eggs",
            .ingredientid = egg.ingredientid, .ingredientpluralind = 1}
        Dim mutr As New ImportTrans.ImportTranslations With {.source = "WW", .mwfield = "Measurement Unit", .importname = "c",
            .measurementunitid = cup.measurementunitid}
        Assert.Equal(1, tr.InsertImportTranslation(ingtr))
        Assert.Equal(1, tr.InsertImportTranslation(mutr))
        ' This row is under source BO, so the WW read leaves it out, but it counts toward egg's 2
        ' translations.
        Assert.Equal(1, tr.InsertImportTranslation(New ImportTrans.ImportTranslations With {.source = "BO", .mwfield = "Ingredient", .importname = "egg", .ingredientid = egg.ingredientid}))
        ' InsertImportTranslation gives only a row count, so the id is looked up from the record.
        mutr.transid = tr.GetImportTranslationId(mutr)

        Dim list As List(Of ImportTrans.ImportTranslations) = Nothing
        Assert.True(tr.GetImportTranslations("WW", list), DbCommon.dberrormsg)
        ' The WW translations come back as c, then large eggs.
        Assert.Equal({"c", "large eggs"}, list.Select(Function(t) t.importname))
        Assert.Equal({"Measurement Unit", "cup"}, {list(0).mwfield, list(0).measurementunitname})
        Assert.Equal({"Ingredient", "eggs"}, {list(1).mwfield, list(1).ingredientname})
        Assert.Equal(2, tr.GetIngredientImportTranslationCount(egg.ingredientid))

        mutr.importname = "cups"
        Assert.Equal(1, tr.UpdateImportTranslation(mutr))
        Assert.True(tr.DeleteImportTranslation(mutr.transid))
        ' A second delete of the same id returns False, and the id lookup then returns -1.
        Assert.False(tr.DeleteImportTranslation(mutr.transid))
        Assert.Equal(-1, tr.GetImportTranslationId(mutr))
        ' With the unit translation already gone, removing egg's translations leaves nothing under
        ' WW.
        Assert.True(tr.DeleteIngredientImportTranslation(egg.ingredientid))
        Assert.True(tr.GetImportTranslations("WW", list))
        Assert.Empty(list)
    End Sub

    ''' <summary>A three-day menu with one dinner on day 2, inserted as MtnMenus.InsertMenu does.</summary>
    Private Function AddMenu(re As Recipes) As mwMenus
        Dim bm As New mwMenus With {.menuname = "Week", .sourcetype = 1, .startdate = start, .numberofdays = 3, .numberofpeople = 2}
        ' The menu id is looked up by name and start date, since the insert returns only a row
        ' count.
        Assert.Equal(1, bm.InsertMenuDb())
        bm.menuid = ReadId("GetMenuId", "MenuId", bm.menuname, bm.startdate)
        ' The first three dates are day rows, the middle day holds one Dinner, and that Dinner
        ' holds the recipe.
        bm.MenuViewlist = New ObservableCollection(Of MenuView) From {
            New MenuView With {.listlevel = 0, .itemname = start.ToLongDateString},
            New MenuView With {.listlevel = 0, .itemname = start.AddDays(1).ToLongDateString},
            New MenuView With {.listlevel = 1, .itemname = "Dinner"},
            New MenuView With {.listlevel = 2, .itemid = re.recipeheader.recipeid, .itemname = re.recipeheader.recipename},
            New MenuView With {.listlevel = 0, .itemname = start.AddDays(2).ToLongDateString}}
        ' The day rows are dated from the start passed in, so the Dinner falls on 5 March.
        Assert.True(bm.InsertMenuMeals(start))
        ' The meal recipes are inserted after the meals whose ids they use.
        Assert.True(bm.InsertMealRecipes())
        ' Sets each recipe's last-used date to its meal's date.
        Assert.True(bm.UpdateRecipeLastUsed())
        Return bm
    End Function

End Class
