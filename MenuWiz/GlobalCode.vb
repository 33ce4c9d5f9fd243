Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls.Ribbon
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports cyreTia

''' <summary>
''' Code shared by the main window's partial files and the dialogs: the start of the program, the
''' Save/Close/Image dispatch, the recipe drop-down rmenu, the recipe editor's category controls,
''' look-ups, text rules and visual-tree helpers.
''' </summary>
Module GlobalCode

#Region "Start"
    ''' <summary>
    ''' Sets the folders, opens (or creates) the database, brings it to this program's version,
    ''' loads the shared lists and fills the ribbon. Returns a DbCommon.initrc value.
    ''' </summary>
    Public Function InitMenuWiz() As Integer
        Dim m As New Migrate
        Dim newdb As Boolean
        ' The user's data folder ends with a separator, so both "workdirectory & name" and
        ' "workdirectory & "\name"" land inside it. exedirectory has none: "\MenuWiz.chm" is added.
        workdirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "MenuWiz") & Path.DirectorySeparatorChar
        imagedirectory = workdirectory & "RecipeImages" & Path.DirectorySeparatorChar
        exedirectory = AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        soundsdirectory = Path.Combine(exedirectory, "Sounds")
        dbfullpath = workdirectory & "MenuWiz.accdb"
        Try
            Directory.CreateDirectory(imagedirectory)
            newdb = Not File.Exists(dbfullpath)
            conn.ConnectionString = initconnectionstring & dbfullpath
            If newdb AndAlso OperatingSystem.IsWindows() Then
                ' The Access engine opens only an existing file, so an empty one is made first.
                Dim cat As Object = CreateObject("ADOX.Catalog")
                cat.Create(conn.ConnectionString)
                cat.ActiveConnection.Close()
            End If
            conn.Open()
            If newdb AndAlso Not DbCommon.CreateDatabase() Then
                ' A half-built file would be taken for a user's database at the next start.
                conn.Close()
                File.Delete(dbfullpath)
                Return initrc.dberror
            End If
            Select Case m.CheckVersion()
                Case migraterc.updateneeded
                    ' A database just created from the script is upgraded without asking.
                    If Not newdb AndAlso MsgBox("The database must be upgraded to this version of the program. Upgrade now?", MsgBoxStyle.YesNo, "Upgrade Database") = MsgBoxResult.No Then Return initrc.migratecancelled
                    If Not m.UpgradeDb() Then Return initrc.migratefailed
                Case migraterc.oldprogram
                    MsgBox("The database " & dbfullpath & " belongs to a newer version of the program.", MsgBoxStyle.OkOnly, "Critical Error")
                    Return initrc.migratecancelled
                Case migraterc.dberror
                    Return initrc.dberror
            End Select

            Dim tm As New mwTemplates
            If Not (mc.ReadCategories() AndAlso RecipeNames.ReadRecipeNames() AndAlso Ingredient.ReadIngredients() _
                    AndAlso MeasurementUnit.ReadMeasurementUnits() AndAlso MealType.ReadMealTypes() AndAlso Shop.ReadAllStores() _
                    AndAlso tm.ReadTemplates() AndAlso mwMenus.ReadMenus() AndAlso ShoppingList.ReadAllShoppingLists() _
                    AndAlso CookIns.CreateCookList()) Then Return initrc.dberror
            ' A home store setting that names no store (as on a new database) takes the store marked home.
            If Not Shop.storelist.Any(Function(s) s.storeid = My.Settings.homestoreid) Then My.Settings.homestoreid = Shop.homeshopid
            Recipes.noparentcatlist = New ObservableCollection(Of Recipes.Categories)
            For Each c In Recipes.categorieslist
                If c.parent = -1 Then Recipes.noparentcatlist.Add(c)
            Next
            DeleteOldHistory()

            UpdateRecipeMenu()
            mw.btemplateitemscat.ItemsSource = mwMenus.menulist
            mw.templateitemscat.ItemsSource = mwTemplates.templatelist
            mw.slistitemscat.ItemsSource = ShoppingList.slist
            mw.rcitemscat.ItemsSource = CookIns.cooklist
            mw.noservgal.Items.Add(New RibbonGalleryCategory With {.ItemsSource = Enumerable.Range(1, 20)})
            mw.symbgal.Items.Add(New RibbonGalleryCategory With {.ItemsSource = {"°C", "°F", "°", "½", "⅓", "⅔", "¼", "¾", "⅛"}})
            mw.menutemplateused.ItemsSource = mwTemplates.templatelist
            mw.slmenusource.ItemsSource = mwMenus.menulist
            mw.slshop.ItemsSource = Shop.storelist
        Catch ex As Exception
            dberrormsg = ex.Message
            Return initrc.dberror
        End Try
        appbodyopen = False
        Return initrc.ok
    End Function

    ''' <summary>
    ''' Deletes the shopping lists and menus older than the retention settings (days; 0 keeps
    ''' them all) through their own delete routines, which also take them out of the shared lists.
    ''' A menu counts from its last day. One that cannot be deleted is kept, and the message says so.
    ''' </summary>
    Private Sub DeleteOldHistory()
        Dim keep As Integer = Val(My.Settings.shoplistkeepdays)
        If keep > 0 Then
            For Each s In ShoppingList.slist.ToList
                If s.slistdate.AddDays(keep) < Today Then
                    Try
                        If Not s.DeleteShoppingListDb() Then mw.messages.Text = "Old shopping list " & s.slistfullname & " not deleted. " & s.slmsg
                    Catch ex As Exception
                        mw.messages.Text = "Old shopping list " & s.slistfullname & " not deleted. " & ex.Message
                    End Try
                End If
            Next
        End If
        keep = Val(My.Settings.menukeepdays)
        If keep > 0 Then
            For Each mn In mwMenus.menulist.ToList
                If mn.startdate.AddDays(mn.numberofdays + keep) < Today Then
                    Try
                        If Not mn.DeleteMenuDb() Then mw.messages.Text = "Old menu " & mn.menuname & " not deleted. " & mn.bmmsg
                    Catch ex As Exception
                        mw.messages.Text = "Old menu " & mn.menuname & " not deleted. " & ex.Message
                    End Try
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The Save, Close and Image routines of the four editors, by currentfunctionname.
    ''' </summary>
    Public Sub InitFunctions()
        Dim names() As String = {"recipe", "menu", "template", "shoppinglist"}
        Dim saves() As noargfunc = {AddressOf mr.SaveRecipe, AddressOf mb.SaveMenu, AddressOf mt.SaveTemplate, AddressOf sl.SaveShoppingList}
        Dim closes() As noargfunc = {AddressOf mr.CloseRecipe, AddressOf mb.CloseMenu, AddressOf mt.CloseTemplate, AddressOf sl.CloseShoppingList}
        functionlist = New List(Of FunctionStruct)
        For i = 0 To names.Length - 1
            functionlist.Add(New FunctionStruct With {.ftype = functiontype.fsave, .fname = names(i), .faddr = saves(i)})
            functionlist.Add(New FunctionStruct With {.ftype = functiontype.fclose, .fname = names(i), .faddr = closes(i)})
        Next
        functionlist.Add(New FunctionStruct With {.ftype = functiontype.fimage, .fname = "recipe", .faddr = AddressOf mr.GetImage})
    End Sub

    ''' <summary>
    ''' Runs routine ftype (Structures.functiontype) of the open editor. False when it was
    ''' cancelled or failed; True when it succeeded or nothing is open.
    ''' </summary>
    Public Function OpenMWObject(ftype As Integer) As Boolean
        For Each f In functionlist
            If f.ftype = ftype AndAlso f.fname = currentfunctionname Then Return f.faddr()
        Next
        Return True
    End Function
#End Region

#Region "Recipe drop-down"
    ''' <summary>
    ''' The one image of every category entry in rmenu. The handlers compare an entry's
    ''' ImageSource with it by reference to tell a category from a recipe.
    ''' </summary>
    Public catbmi As ImageSource

    Private Function IsCategoryItem(o As Object) As Boolean
        Return TypeOf o Is RibbonMenuItem AndAlso CType(o, RibbonMenuItem).ImageSource Is catbmi
    End Function

    ''' <summary>
    ''' The category entry with this id, at the top of rmenu or under its parent category.
    ''' </summary>
    Private Function FindCategoryItem(catid As Integer) As RibbonMenuItem
        For Each top As Object In mw.rmenu.Items
            If IsCategoryItem(top) Then
                If top.Tag = catid Then Return top
                For Each subcat As Object In top.Items
                    If IsCategoryItem(subcat) AndAlso subcat.Tag = catid Then Return subcat
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' An empty level shows a placeholder with Tag 0: "No categories" under the new-recipe
    ''' entry, "No recipes" in a category.
    ''' </summary>
    Private Sub ShowPlaceholder(parent As ItemsControl)
        Dim top As Boolean = parent Is mw.rmenu
        If parent.Items.Count > If(top, 1, 0) Then Return
        Dim p As New RibbonMenuItem With {.Header = If(top, "No categories", "No recipes"), .Tag = 0}
        If top Then
            AddHandler p.PreviewMouseLeftButtonUp, AddressOf mw.rmenucategory_LeftButtonUp
        Else
            AddHandler p.Click, AddressOf mw.rmenu_Click
        End If
        parent.Items.Add(p)
    End Sub

    ''' <summary>
    ''' Builds rmenu from Recipes.categorieslist and RecipeNames.recipenamelist: the new-recipe
    ''' entry, then each category with its sub-categories and recipes.
    ''' </summary>
    Public Sub UpdateRecipeMenu()
        If catbmi Is Nothing Then catbmi = New BitmapImage(New Uri("pack://application:,,,/Images/categorys.png"))
        mw.rmenu.Items.Clear()
        Dim nr As New RibbonMenuItem With {.Name = "nrecipe", .Header = "New recipe"}
        AddHandler nr.Click, AddressOf mw.rMenuContext_Click
        mw.rmenu.Items.Add(nr)
        For Each c In Recipes.categorieslist
            If c.parent = -1 Then AddMenuItem("", c.categoriesname, c.categoriesid)
        Next
        ShowPlaceholder(mw.rmenu)
    End Sub

    ''' <summary>
    ''' Adds a category entry, in name order, at the top ("" parent) or under the parent of that
    ''' name, with its sub-categories and its recipes.
    ''' </summary>
    Public Sub AddMenuItem(parentname As String, catname As String, catid As Integer)
        Dim parent As ItemsControl = mw.rmenu
        Dim i As Integer = 1
        For Each top As Object In mw.rmenu.Items
            If IsCategoryItem(top) AndAlso parentname <> "" AndAlso top.Header = parentname Then
                parent = top
                i = 0
            End If
        Next
        Dim ci As New RibbonMenuItem With {.Header = catname, .Tag = catid, .ImageSource = catbmi, .ContextMenu = mw.FindResource("rCatContextMenu")}
        AddHandler ci.PreviewMouseLeftButtonUp, AddressOf mw.rmenucategory_LeftButtonUp
        AddHandler ci.PreviewMouseUp, AddressOf mw.rCatContext_rbPreviewMouseUp
        AddHandler ci.ContextMenuOpening, AddressOf mw.rCatContext_Opening
        For j = parent.Items.Count - 1 To 0 Step -1
            If Equals(CType(parent.Items(j), FrameworkElement).Tag, 0) Then parent.Items.RemoveAt(j)
        Next
        ' Categories come before recipes.
        While i < parent.Items.Count AndAlso IsCategoryItem(parent.Items(i)) AndAlso String.Compare(parent.Items(i).Header, catname, True) < 0
            i += 1
        End While
        parent.Items.Insert(i, ci)
        For Each c In Recipes.categorieslist
            If c.parent = catid Then AddMenuItem(catname, c.categoriesname, c.categoriesid)
        Next
        AddMenuRecipes(parentname, catname, catid)
    End Sub

    ''' <summary>
    ''' (Re)fills the recipe entries of category catid from RecipeNames.recipenamelist.
    ''' </summary>
    Public Sub AddMenuRecipes(parentname As String, catname As String, catid As Integer)
        Dim ci As RibbonMenuItem = FindCategoryItem(catid)
        If ci Is Nothing Then Return
        For i = ci.Items.Count - 1 To 0 Step -1
            If Not IsCategoryItem(ci.Items(i)) Then ci.Items.RemoveAt(i)
        Next
        For Each rn In RecipeNames.recipenamelist
            If rn.categoriesid = catid Then
                Dim ri As New RibbonMenuItem With {.Header = rn.recipename, .Tag = rn.recipeid, .ContextMenu = mw.FindResource("rRecipeContextMenu")}
                AddHandler ri.Click, AddressOf mw.rmenu_Click
                AddHandler ri.PreviewMouseUp, AddressOf mw.rRecipeContext_rbPreviewMouseUp
                AddHandler ri.ContextMenuOpening, AddressOf mw.rRecipeContext_Opening
                ci.Items.Add(ri)
            End If
        Next
        ShowPlaceholder(ci)
    End Sub

    ''' <summary>
    ''' Removes the category entry catid, with what it holds.
    ''' </summary>
    Public Sub DeleteMenuItem(parentname As String, catid As Integer)
        Dim ci As RibbonMenuItem = FindCategoryItem(catid)
        If ci Is Nothing Then Return
        Dim parent As ItemsControl = ci.Parent
        parent.Items.Remove(ci)
        ShowPlaceholder(parent)
    End Sub

    ''' <summary>
    ''' A new recipe appears under each of its categories (recipenamelist is read again first).
    ''' </summary>
    Public Sub InsertRecipeCategories(cats As ObservableCollection(Of Recipes.Categories))
        For Each c In cats
            AddMenuRecipes("", c.categoriesname, c.categoriesid)
        Next
    End Sub

    ''' <summary>
    ''' Removes the recipe being deleted (recipeid) from each of its categories.
    ''' </summary>
    Public Sub DeleteRecipeItem(cats As ObservableCollection(Of Recipes.Categories), recipeid As Integer)
        For Each c In cats
            Dim ci As RibbonMenuItem = FindCategoryItem(c.categoriesid)
            If ci Is Nothing Then Continue For
            For i = ci.Items.Count - 1 To 0 Step -1
                If Not IsCategoryItem(ci.Items(i)) AndAlso Equals(CType(ci.Items(i), FrameworkElement).Tag, recipeid) Then ci.Items.RemoveAt(i)
            Next
            ShowPlaceholder(ci)
        Next
    End Sub

    ''' <summary>
    ''' Gives the open recipe's entries under these categories its current name.
    ''' </summary>
    Public Sub UpdateRecipeItemNames(cats As ObservableCollection(Of Recipes.Categories))
        For Each c In cats
            Dim ci As RibbonMenuItem = FindCategoryItem(c.categoriesid)
            If ci Is Nothing Then Continue For
            For Each ri As Object In ci.Items
                If Not IsCategoryItem(ri) AndAlso Equals(ri.Tag, mr.re.recipeheader.recipeid) Then ri.Header = mr.re.recipeheader.recipename
            Next
        Next
    End Sub

    Public Sub ReadRecipeNameList()
        RecipeNames.ReadRecipeNames()
    End Sub
#End Region

#Region "Recipe editor"
    ''' <summary>
    ''' Fills the category tree (TreeViewItems, Tag = category id, sub-categories under their
    ''' parent) and shows the open recipe's categories in rcategories.
    ''' </summary>
    Public Sub PopulateRecipeCategories()
        mw.tvcategories.Items.Clear()
        For Each c In Recipes.categorieslist
            If c.parent = -1 Then
                Dim tvi As New TreeViewItem With {.Header = c.categoriesname, .Tag = c.categoriesid, .IsExpanded = c.isexpanded}
                For Each s In Recipes.categorieslist
                    If s.parent = c.categoriesid Then tvi.Items.Add(New TreeViewItem With {.Header = s.categoriesname, .Tag = s.categoriesid})
                Next
                mw.tvcategories.Items.Add(tvi)
            End If
        Next
        mw.rcategories.ItemsSource = mr.re.recipecategories
    End Sub

    Public Sub IngredientContextAction(name As String)
        Select Case name
            Case "addingredientbefore"
                mr.csAddIngredientBefore()
            Case "addingredientafter"
                mr.csAddIngredientAfter()
            Case "deleteingredient"
                mr.csDeleteIngredient()
        End Select
    End Sub
#End Region

#Region "Look-ups and text rules"
    ''' <summary>
    ''' A copy of the recipe's first entry in recipenamelist (the caller changes its
    ''' categoriesid), or Nothing.
    ''' </summary>
    Public Function FindRecipeNamesRec(id As Integer) As RecipeNames
        For Each rn In RecipeNames.recipenamelist
            If rn.recipeid = id Then Return New RecipeNames With {.recipeid = rn.recipeid, .recipename = rn.recipename, .categoriesid = rn.categoriesid, .categoriesname = rn.categoriesname, .frequency = rn.frequency, .lastused = rn.lastused}
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The id of the meal type of this name (case ignored), or -1.
    ''' </summary>
    Public Function GetMealTypeId(header As Object) As Integer
        For Each m In MealType.mealtypelist
            If String.Compare(m.mealtypename, CStr(header), True) = 0 Then Return m.mealtypeid
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The English plural offered for a new name: "cup" gives "cups", "dish" "dishes",
    ''' "berry" "berries".
    ''' </summary>
    Public Function GetPlural(word As String) As String
        If String.IsNullOrEmpty(word) Then Return word
        Dim w As String = word.ToLower
        If w.EndsWith("s") Or w.EndsWith("x") Or w.EndsWith("z") Or w.EndsWith("ch") Or w.EndsWith("sh") Then Return word & "es"
        If w.Length > 1 AndAlso w.EndsWith("y") AndAlso "aeiou".IndexOf(w(w.Length - 2)) = -1 Then Return word.Substring(0, word.Length - 1) & "ies"
        Return word & "s"
    End Function

    ''' <summary>
    ''' A typed quantity in the form QtyToDecimal reads: "1.5" and "1 1/2" give "1 ½", "" stays "".
    ''' "-1" when the text is no quantity.
    ''' </summary>
    Public Function QtyToFraction(qty As String) As String
        Dim whole As String = ""
        If qty Is Nothing Then Return ""
        qty = qty.Trim
        If qty = "" Then Return ""
        If IsNumeric(qty) Then Return DecimalToFraction(qty)
        Dim p As Integer = qty.LastIndexOf(" ")
        If p > -1 Then
            whole = qty.Substring(0, p).Trim
            If Not IsNumeric(whole) Then Return "-1"
            whole &= " "
        End If
        Dim frc As String = qty.Substring(p + 1)
        For i = 1 To fractiontable.GetUpperBound(0) - 1
            If frc = fractiontable(i, 0) Or frc = fractiontable(i, 1) Then Return whole & fractiontable(i, 1)
        Next
        Return "-1"
    End Function
#End Region

#Region "Visual tree"
    ''' <summary>
    ''' The cell at row and column; the row is scrolled into view and generated when needed.
    ''' </summary>
    Public Function GetCell(grid As DataGrid, row As Integer, column As Integer) As DataGridCell
        Dim r As DataGridRow = grid.ItemContainerGenerator.ContainerFromIndex(row)
        If r Is Nothing Then
            grid.ScrollIntoView(grid.Items(row))
            grid.UpdateLayout()
            r = grid.ItemContainerGenerator.ContainerFromIndex(row)
        End If
        Dim presenter As DataGridCellsPresenter = FindVisualChild(Of DataGridCellsPresenter)(r)
        If presenter Is Nothing Then
            r.ApplyTemplate()
            presenter = FindVisualChild(Of DataGridCellsPresenter)(r)
        End If
        Dim cell As DataGridCell = presenter.ItemContainerGenerator.ContainerFromIndex(column)
        If cell Is Nothing Then
            grid.ScrollIntoView(grid.Items(row), grid.Columns(column))
            cell = presenter.ItemContainerGenerator.ContainerFromIndex(column)
        End If
        Return cell
    End Function

    ''' <summary>
    ''' The first visual descendant of type T (depth first), or Nothing.
    ''' </summary>
    Public Function FindVisualChild(Of T As DependencyObject)(obj As DependencyObject) As T
        For i = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If TypeOf child Is T Then Return CType(child, T)
            Dim found As T = FindVisualChild(Of T)(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The first visible, enabled descendant that can take the focus, or Nothing.
    ''' </summary>
    Public Function FindFirstFocusableElement(obj As DependencyObject) As IInputElement
        For i = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            Dim ui As UIElement = TryCast(child, UIElement)
            If ui IsNot Nothing AndAlso ui.Focusable AndAlso ui.IsEnabled AndAlso ui.IsVisible Then Return ui
            Dim found As IInputElement = FindFirstFocusableElement(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function
#End Region

#Region "Windows"
    ''' <summary>
    ''' Opens a window that shows the recipe recipeid; -1 shows the current item, the recipe last
    ''' picked in the ribbon. Each window stays in displayedrecipes until it is closed.
    ''' </summary>
    Public Sub DisplayRecipe(ByVal recipeid As Integer)
        If recipeid = -1 Then recipeid = CInt(currentitemid)
        dr = New DispRecipe(recipeid)
        displayedrecipes.Add(dr)
        dr.Show()
    End Sub
#End Region

#Region "Cooking instructions"
    ''' <summary>
    ''' Opens cooking instructions for the meal of the open menu's selected row, as the meal row's
    ''' "cmethods" item does: new ones when the meal has none yet. A recipe row stands for the meal
    ''' above it. A menu with unsaved changes is saved first.
    ''' </summary>
    Public Sub DisplayCookingInstructions()
        Dim idx As Integer = -1
        If GlobalData.currentfunctionname = "menu" Then idx = GlobalData.mw.menulb.SelectedIndex
        While idx > 0 AndAlso GlobalData.mb.bm.MenuViewlist(idx).listlevel = mwMenus.levelno.lvlrecipe
            idx -= 1
        End While
        If idx = -1 OrElse GlobalData.mb.bm.MenuViewlist(idx).listlevel <> mwMenus.levelno.lvlmeal Then
            GlobalData.mw.messages.Text = "Please open a menu and select a meal for the cooking instructions"
            Beep()
            Exit Sub
        End If

        ' A meal row carries its meal id only once the menu is saved.
        If GlobalData.datahaschanged AndAlso Not OpenMWObject(functiontype.fsave) Then Exit Sub
        Dim mv As MenuView = GlobalData.mb.bm.MenuViewlist(idx)
        GlobalData.mmdlg = New MtnCookIns(mv.itemid, mv.itemname, GlobalData.mb.bm.numberofpeople, GlobalData.mb.FindItemDate(idx))
        With GlobalData.mmdlg
            .Owner = GlobalData.mw
            .ShowInTaskbar = False
            .WindowStyle = WindowStyle.SingleBorderWindow
        End With
    End Sub

    ''' <summary>
    ''' Deletes the cooking instructions of currentitemid (set by a right click on rcitems): their
    ''' steps, then their header, and takes the header out of cooklist.
    ''' </summary>
    Public Sub DeleteSelectedCi()
        Dim ci As New CookIns
        ci.ciheaderrec.ciid = CInt(GlobalData.currentitemid)

        If MsgBox("Delete " & GlobalData.currentitemname & " ?", MsgBoxStyle.YesNo, "Delete Cooking Instructions") = MsgBoxResult.No Then
            GlobalData.mw.messages.Text = "Delete cancelled"
            Exit Sub
        End If

        If Not ci.DeleteCookingInstructions() OrElse Not ci.DeleteCiHeader() Then
            GlobalData.mw.messages.Text = "Delete Cooking Instructions failed"
            Beep()
            Exit Sub
        End If

        For Each el As CiHeader In CookIns.cooklist
            If el.ciid = ci.ciheaderrec.ciid Then
                ' Exit For follows at once, so the loop never goes on over the changed list.
                CookIns.cooklist.Remove(el)
                Exit For
            End If
        Next
        GlobalData.mw.messages.Text = "Cooking instructions successfully deleted"
    End Sub
#End Region
End Module
