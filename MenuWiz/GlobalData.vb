' Holds application-wide state as module fields: objects created at start-up, the current item and
' copy state, references to dialogs, and lookup tables of context actions. A VB module's fields
' are shared, so every form reads and writes the same instances. The initializers run once, when
' the module is first touched. Fields without an initializer start as Nothing, False or zero, and
' other code must assign them before they are dereferenced.
Imports System.Collections.ObjectModel

Module GlobalData
  Public mw As MenuWiz
  Public mr As MtnRecipes = New MtnRecipes
  Public mc As cyreTia.Category = New cyreTia.Category
  Public mt As MtnTemplates = New MtnTemplates
  Public mb As MtnMenus = New MtnMenus
  Public sl As MtnShopList = New MtnShopList
  ''' <summary>
  ''' Unlike displayedrecipes below, this list is not created here, so it stays Nothing until
  ''' something assigns it.
  ''' </summary>
  Public functionlist As List(Of FunctionStruct)
  Public displayedrecipes As List(Of DispRecipe) = New List(Of DispRecipe)
  Public printcandidate As Integer
  Public objectlist As ObservableCollection(Of Object) = New ObservableCollection(Of Object)
  Public ingredienthitlist As List(Of cyreTia.Ingredient)
  Public categoryrecipelist As ObservableCollection(Of cyreTia.RecipeNames)
  Public dr As DispRecipe
  Public ex As Export
  Public im As Export
  Public cidlg As MaintainIngredients
  Public cmdlg As MaintainMeasurementUnits
  Public cadlg As MtnCategories
  Public csdlg As MtnShop
  ''' <summary>
  ''' mmdlg and dmdlg are both declared as MtnCookIns, so two separate instances of that type can be
  ''' held at once.
  ''' </summary>
  Public mmdlg As MtnCookIns
  Public imdlg As Images
  Public dmdlg As MtnCookIns
  Public midlg As MveIngLocs
  Public sedlg As Settings
  Public iodlg As BulkIngredients
  Public brdlg As RecipeList
  Public fs1 As IO.StreamWriter
  ''' <summary>
  ''' New Date is the default Date value, the same value the field would have with no initializer.
  ''' </summary>
  Public startdate As Date = New Date
  Public appbodyopen As Boolean = False
  Public currentfunctionname, currentitemid, currentitemname, copyoption As String
  Public currentcopyfunction As Integer
  Public datahaschanged As Boolean = False
  Public tvrecipeindex As Integer
  ''' <summary>
  ''' Copied from the user settings once, at module initialization; a later change to
  ''' My.Settings.bgimageopacity is not seen here unless this field is reassigned.
  ''' </summary>
  Public bgimageopacity As Single = My.Settings.bgimageopacity
  ''' <summary>
  ''' The upper bounds 21 and 3 give 22 rows of 4 strings, and the initializer must supply exactly
  ''' that shape or the code will not compile. Each row holds a key, an action name, a second action
  ''' name or an empty string, and a y or n flag. The key recipeitem has two rows with different
  ''' actions, so a search on the first column can match twice.
  ''' </summary>
  Public tvcontexttable(,) As String = New String(21, 3) _
           {{"recipeitem", "openrecipe", "deleterecipe", "n"},
            {"recipeitem", "displayrecipe", "", "y"},
            {"recipecategory", "newrecipe", "", "n"},
            {"tvrecipies", "newrecipe", "", "n"},
            {"BMenus", "openbmenu", "deletebmenu", "n"},
            {"tvbmenus", "newbmenu", "", "n"},
            {"Menus", "openmenu", "deletemenu", "n"},
            {"tvmenus", "newmenu", "", "n"},
            {"Meals", "openmeal", "deletemeal", "n"},
            {"tvmeals", "newmeal", "", "n"},
            {"ShoppingList", "openshoppinglist", "deleteshoppinglist", "n"},
            {"tvshoppinglist", "newshoppinglist", "", "n"},
            {"Ingredient", "editingredient", "", "y"},
            {"tvingredients", "openingredient", "", "y"},
            {"Categories", "editcategory", "", "y"},
            {"tvrecipecategories", "opencategory", "", "y"},
             {"MeasurementUnit", "editmeasurementunit", "", "y"},
            {"tvmeasurementunits", "openmeasurementunit", "", "y"},
            {"Shop", "editstore", "", "y"},
            {"tvstores", "openstore", "", "y"},
            {"tvcook", "newci", "", "y"},
            {"MenuMeal", "openci", "deleteci", "y"}}
  ''' <summary>
  ''' Entries are grouped by entrytype 0 to 3, and each group lists action names in order, so
  ''' filtering on entrytype yields one group. addmealtype appears in all four groups.
  ''' </summary>
  Public contextmenutab As List(Of contextmenuentry) = New List(Of contextmenuentry) From {
            New contextmenuentry With {.entrytype = 0, .entryname = "addmealtype"},
            New contextmenuentry With {.entrytype = 0, .entryname = "deletedaymeals"},
            New contextmenuentry With {.entrytype = 1, .entryname = "addmealtype"},
            New contextmenuentry With {.entrytype = 1, .entryname = "deletemealitems"},
            New contextmenuentry With {.entrytype = 1, .entryname = "addaftermeal"},
            New contextmenuentry With {.entrytype = 1, .entryname = "renamemeal"},
            New contextmenuentry With {.entrytype = 1, .entryname = "deletemeal"},
            New contextmenuentry With {.entrytype = 2, .entryname = "addmealtype"},
            New contextmenuentry With {.entrytype = 2, .entryname = "replaceitem"},
            New contextmenuentry With {.entrytype = 2, .entryname = "addafteritem"},
            New contextmenuentry With {.entrytype = 2, .entryname = "deleteitem"},
            New contextmenuentry With {.entrytype = 3, .entryname = "addmealtype"},
            New contextmenuentry With {.entrytype = 3, .entryname = "replaceitem"},
            New contextmenuentry With {.entrytype = 3, .entryname = "addafteritem"},
            New contextmenuentry With {.entrytype = 3, .entryname = "deleteitem"}}
  ''' <summary>
  ''' Uses the same scheme with types 0 to 2, but every name starts with c, so none of them collides
  ''' with a name in contextmenutab.
  ''' </summary>
  Public contextbmenutab As List(Of contextmenuentry) = New List(Of contextmenuentry) From {
            New contextmenuentry With {.entrytype = 0, .entryname = "caddmealtype"},
            New contextmenuentry With {.entrytype = 1, .entryname = "caddmealtype"},
            New contextmenuentry With {.entrytype = 1, .entryname = "crenamemealtype"},
            New contextmenuentry With {.entrytype = 1, .entryname = "cdeletemealtype"},
            New contextmenuentry With {.entrytype = 1, .entryname = "caddrecipe"},
            New contextmenuentry With {.entrytype = 1, .entryname = "cmethods"},
            New contextmenuentry With {.entrytype = 2, .entryname = "creplacerecipe"},
            New contextmenuentry With {.entrytype = 2, .entryname = "creplacefromsource"},
            New contextmenuentry With {.entrytype = 2, .entryname = "caddrecipe"},
            New contextmenuentry With {.entrytype = 2, .entryname = "cdeleterecipe"},
            New contextmenuentry With {.entrytype = 2, .entryname = "cdisplayrecipe"}}
  ''' <summary>
  ''' Created but not started; the elapsed time stays zero until Start or Restart is called.
  ''' </summary>
  Public stopwatch As Stopwatch = New Stopwatch()
End Module
