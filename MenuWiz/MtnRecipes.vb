' Drives the recipe editing panel. It loads a blank or stored recipe into the shared re object,
' binds its header, ingredient and method collections to the window's controls, and edits those
' collections in memory as the user adds or removes rows. Edits set the shared datahaschanged
' flag, which CloseRecipe checks before hiding the panel. SaveRecipe routes to an insert or an
' update according to insertorupdate, which InitRecipeFields clears and ReadRecipe or a successful
' save sets, and both paths first pass VerifyRecipeFields. Deleting a listed recipe uses a
' separate Recipes object, after usage checks against templates, cooking instructions and menus.
Option Explicit On
Imports System.Windows
Imports System.Windows.Controls
Imports cyreTia
Imports cyreTia.Recipes

Public Class MtnRecipes
    Inherits DependencyObject
    ''' <summary>
    ''' The recipe open in the panel, with its header, categories, ingredients and methods. Every
    ''' editing method here works on this instance, and the controls are bound to its collections.
    ''' </summary>
    Public re As New Recipes
    ''' <summary>
    ''' Scale factor from the last change of serving count, as new count divided by old.
    ''' </summary>
    Private ratio As Single
    ''' <summary>
    ''' False means the open recipe has not been stored yet, so SaveRecipe inserts it. True means it
    ''' has an id, so SaveRecipe updates it.
    ''' </summary>
    Private insertorupdate As Boolean

    Public Sub AddCategory(ByRef tvi As TreeViewItem)
        Dim parentcat As Categories
        Dim maincat, origcat As Categories
        Dim curitem As Categories
        mw.messages.Text = ""
        If re.recipecategories IsNot Nothing Then
            ' Categories are matched by id against the tree item's Tag, so picking a category
            ' already on the recipe changes nothing and leaves the changed flag as it was.
            For Each curitem In re.recipecategories  'Don't let same category be selected twice
                If curitem.categoriesid = tvi.Tag Then
                    Exit Sub
                End If
            Next
        End If
        maincat = mc.FindCategory(tvi.Tag)
        ' The copy is renamed below, so the category looked up by the Tag keeps its own name.
        origcat = DirectCast(maincat.Clone, Categories)
        ' A parent of -1 marks a top-level category. A child is shown with its parent's name in
        ' front, for example parent "Desserts" and child "Cakes" give "Desserts - Cakes".
        If maincat.parent <> -1 Then
            parentcat = mc.FindCategory(maincat.parent)
            origcat.categoriesname = parentcat.categoriesname & " - " & maincat.categoriesname
        End If
        re.recipecategories.Add(origcat)
        datahaschanged = True
    End Sub

    Public Sub ChangeNumberOfPeople(ByVal newnumber As String)
        Dim rec As RecipeIngredient
        If currentfunctionname <> "recipe" Then Exit Sub
        ' Returning when the current count is Nothing keeps the division below from running on an
        ' unset count.
        If re.recipeheader.numberofpeople = Nothing Then Exit Sub
        If newnumber <> re.recipeheader.numberofpeople Then
            ' The string is converted implicitly. Going from 4 people to 6 gives ratio 1.5, so
            ' each ingredient with a quantity is scaled by 1.5. Ingredients whose realquantity is
            ' Nothing are left alone.
            ratio = newnumber / re.recipeheader.numberofpeople
            For Each rec In re.recipeingredientlist
                If rec.realquantity <> Nothing Then
                    Recipes.ConvertToNewQuantity(rec, ratio)
                End If
            Next

            re.recipeheader.numberofpeople = newnumber
            'Updat ingredient grid with new quantities
            mw.maintrecipe.DataContext = Nothing
            ' Clearing and then reassigning the DataContext and ItemsSource makes the panel and
            ' the grid re-read the converted values.
            mw.maintrecipe.DataContext = re.recipeheader
            mw.ingrgrid.ItemsSource = Nothing
            mw.ingrgrid.ItemsSource = re.recipeingredientlist
        End If
        ' Set even when the number is unchanged.
        datahaschanged = True
    End Sub

    Public Function CloseRecipe() As Boolean
        Dim rv As Integer
        CloseRecipe = False
        mw.messages.Text = ""
        If datahaschanged Then
            rv = MsgBox("Recipe was Changed. Do you want to save?", MsgBoxStyle.YesNoCancel, "Data was changed")
            ' Cancel returns False and leaves the recipe open with its changes.
            If rv = vbCancel Then
                Exit Function
            End If
            ' Yes leaves the flag to SaveRecipe, so a failed save still counts as changed.
            If rv = vbNo Then datahaschanged = False
            If rv = vbYes Then
                'save
                If SaveRecipe() = False Then
                    ' A failed save also returns False with the panel still open, so the user can
                    ' correct the fields the save rejected.
                    Exit Function
                End If
            End If
        End If
        ' From here on the panel is closed and the shared state is reset, so ChangeNumberOfPeople
        ' and DeleteSelectedRecipe no longer treat a recipe as open.
        mw.maintrecipe.Visibility = Visibility.Hidden
        currentfunctionname = ""
        mw.noserved.IsEnabled = False
        mw.AppBodyGrid.Background.Opacity = bgimageopacity
        appbodyopen = False
        Return True
    End Function

    Sub csAddIngredientBefore()
        Dim selectedindex As Integer
        Dim NewRecipeIngredient As New RecipeIngredient
        NewRecipeIngredient.ingredientname = ""
        selectedindex = mw.ingrgrid.SelectedIndex
        ' With no row selected (-1) there is no position to insert at.
        If selectedindex < 0 Then Exit Sub
        ' Inserting at the selected index pushes the selected row down one place, so the blank row
        ' takes over that index. The current cell is moved to its first column so the user can
        ' type the ingredient name.
        re.recipeingredientlist.Insert(selectedindex, NewRecipeIngredient)
        mw.ingrgrid.SelectedIndex = selectedindex
        mw.ingrgrid.CurrentCell = New DataGridCellInfo(mw.ingrgrid.Items(selectedindex), mw.ingrgrid.Columns(0))
    End Sub

    Sub csAddIngredientAfter()
        Dim selectedindex As Integer
        Dim NewRecipeIngredient As New RecipeIngredient
        NewRecipeIngredient.ingredientname = ""
        selectedindex = mw.ingrgrid.SelectedIndex
        ' An index equal to Count is past the last list item, so there is nothing to insert after.
        If selectedindex = re.recipeingredientlist.Count Or selectedindex < 0 Then Exit Sub
        re.recipeingredientlist.Insert(selectedindex + 1, NewRecipeIngredient)
        mw.ingrgrid.SelectedIndex = selectedindex + 1
        mw.ingrgrid.CurrentCell = New DataGridCellInfo(mw.ingrgrid.Items(selectedindex + 1), mw.ingrgrid.Columns(0))
    End Sub

    Sub csDeleteIngredient()
        Dim selectedindex As Integer
        selectedindex = mw.ingrgrid.SelectedIndex
        If selectedindex = re.recipeingredientlist.Count Or selectedindex = -1 Then Exit Sub
        re.recipeingredientlist.RemoveAt(selectedindex)
        ' The selection is moved only while more than one row remains. For example, deleting index
        ' 2 of 4 rows leaves 3 rows, and 2 equals the new Count - 1, so index 1 is selected.
        ' Deleting index 1 of 4 keeps index 1, which now holds the row that moved up.
        If re.recipeingredientlist.Count > 1 Then
            If selectedindex = re.recipeingredientlist.Count - 1 Then
                mw.ingrgrid.SelectedIndex = selectedindex - 1
            Else
                mw.ingrgrid.SelectedIndex = selectedindex
            End If
        End If
        datahaschanged = True
    End Sub

    Sub csAddMethodBefore()
        Dim selectedindex As Integer
        Dim NewRecipeMethod As New RecipeMethod
        selectedindex = mw.methods.SelectedIndex
        ' With no step selected there is no position to insert at.
        If selectedindex < 0 Then Exit Sub
        re.recipemethodlist.Insert(selectedindex, NewRecipeMethod)
    End Sub

    Sub csAddMethodAfter()
        Dim selectedindex As Integer
        Dim NewRecipeMethod As New RecipeMethod
        selectedindex = mw.methods.SelectedIndex
        ' With no step selected, SelectedIndex is -1, so the new step is inserted at position 0.
        If selectedindex = re.recipemethodlist.Count Then Exit Sub
        re.recipemethodlist.Insert(selectedindex + 1, NewRecipeMethod)
    End Sub

    Sub csDeleteMethod()
        Dim selectedindex As Integer
        selectedindex = mw.methods.SelectedIndex
        If selectedindex = re.recipemethodlist.Count Or selectedindex = -1 Then Exit Sub
        re.recipemethodlist.RemoveAt(selectedindex)
        datahaschanged = True
    End Sub

    ''' <summary>
    ''' The parameter shadows the field re, so this deletes whichever recipe is passed in. Child
    ''' rows are deleted before the header. The first failure stops the sequence, and the deletions
    ''' already made stay in place.
    ''' </summary>
    Private Function DeleteRecipe(re As Recipes) As Boolean
        DeleteRecipe = False
        'Delete recordtabs
        If re.DeleteRecipeMethods = False Then
            mw.messages.Text = "Delete recipe methods failed"
            Beep()
            Exit Function
        End If
        If re.DeleteRecipeIngredients = False Then
            mw.messages.Text = "Delete recipe ingredients failed"
            Beep()
            Exit Function
        End If
        If re.DeleteRecipeCategories = False Then
            mw.messages.Text = "Delete recipe categories failed"
            Beep()
            Exit Function
        End If
        If re.DeleteRecipeHeader = False Then
            mw.messages.Text = "Error deleting recipe. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        Else   'Main record deleted
            mw.messages.Text = "Recipe deleted successfully"
            DeleteRecipe = True
        End If
    End Function

    Public Function DeleteSelectedRecipe() As Boolean
        Dim rectotal As Integer
        DeleteSelectedRecipe = False
        mw.messages.Text = ""
        If appbodyopen = True AndAlso currentfunctionname = "recipe" Then
            ' The recipe open in the panel is matched by id with the selected list item. Deleting
            ' it is refused while it is being edited.
            If Me.re.recipeheader.recipeid = currentitemid Then
                Beep()
                mw.messages.Text = "Recipe being edited. Must be closed before it can be deleted."
                Exit Function
            End If
        End If
        ' The usage checks and deletes below work from their own re, so the recipe being edited
        ' (Me.re) stays as it was. Its header carries only the id and name of the selected item.
        Dim re As New Recipes
        re.recipeheader = New Recipes.RecipeHead
        re.recipeheader.recipeid = currentitemid
        re.recipeheader.recipename = currentitemname
        ' Each usage count returns -1 on a read error, and any error stops the delete.
        rectotal = re.IsRecipeInTemplate()
        If rectotal = -1 Then
            mw.messages.Text = "Error reading recipe count. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If
        If rectotal > 0 Then
            If rectotal > 1 Then
                mw.messages.Text = "Recipe is used " & rectotal.ToString & " times in one or more templates.  Cannot be deleted"
            Else
                mw.messages.Text = "Recipe is used once in a template.  Cannot be deleted"
            End If
            Beep()
            Exit Function
        End If

        'Currently you cannot delete a recipe that is being used in the Cooking Instructions (although the user might wish to do this
        'since the title of the instructions - the recipe name - can be specified by the user in the CI editor. However if the recipe
        'is deleted, the user would have to use the recipe picker to get the title and as soon as this is done the pointer to the recipe
        'would be reloaded if the docment is saved again. So in order to avoid this issue, a recipe used in the CIs cannot be
        'deleted until all CIs are removed from the CIs where it is used)
        rectotal = re.RecipeInCookingInstructions()
        If rectotal = -1 Then
            mw.messages.Text = "Error reading recipe count in cooking instructions. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If
        If rectotal > 0 Then
            mw.messages.Text = "Recipe is used in " & rectotal.ToString & " cooking instructions(s).  Cannot be deleted"
            Beep()
            Exit Function
        End If

        rectotal = re.IsRecipeInMenu()
        If rectotal = -1 Then
            mw.messages.Text = "Error reading recipe count. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If
        If rectotal > 0 Then
            ' Here the user chooses whether to remove the recipe from the menus. This removal
            ' happens before the final confirmation below.
            If MsgBox("Recipe appears " & rectotal.ToString & "times in menu(s).  Yes to delete Recipe in menu(s). No to cancel delete?", MsgBoxStyle.YesNo, "Recipe in Menus") = vbNo Then
                mw.messages.Text = "Delete recipe cancelled"
                Exit Function
            Else
                If re.DeleteRecipesInMenu = False Then
                    mw.messages.Text = "Recipe could not be deleted in menu(s).  Delete cancelled"
                    Beep()
                    Exit Function
                End If
            End If
        End If
        If MsgBox("Delete '" & re.recipeheader.recipename & "'?", MsgBoxStyle.YesNo, "Delete Recipe") = vbNo Then
            mw.messages.Text = "Delete recipe cancelled"
            Exit Function
        End If
        ' The categories are read so that DeleteRecipeItem receives the recipe's category list
        ' along with its id.
        If re.ReadRecipeCategories(currentitemid) = False Then
            mw.messages.Text = DbCommon.dberrormsg
            Exit Function
        End If
        GlobalCode.DeleteRecipeItem(re.recipecategories, re.recipeheader.recipeid)
        ' DeleteRecipe reports its own outcome in the message line. True here means the user
        ' confirmed and the deletion steps ran.
        DeleteRecipe(re)
        ReadRecipeNameList()
        Return True
    End Function


    Public Function GetImage() As Boolean
        GetImage = False
        mw.messages.Text = ""
        Dim cf As New Images
        With cf
            .Owner = mw
            .ShowInTaskbar = False
            .WindowStyle = WindowStyle.SingleBorderWindow
        End With
        Return True
    End Function

    Public Function InitRecipeFields() As Boolean
        Dim NewRecipeMethod As New RecipeMethod
        Dim NewRecipeIngredient As New RecipeIngredient
        InitRecipeFields = True
        mw.messages.Text = ""
        ' A recipe started here has no stored id yet, so the first save inserts it.
        insertorupdate = False
        currentfunctionname = "recipe"
        datahaschanged = False
        re.recipeheader = New Recipes.RecipeHead
        re.recipecategories = New ObjectModel.ObservableCollection(Of Recipes.Categories)
        re.recipeingredientlist = New ObjectModel.ObservableCollection(Of Recipes.RecipeIngredient)
        ' The ingredient and method lists each start with one blank row, so the grid and the step
        ' list have a row the user can select before using the insert-before and insert-after
        ' commands.
        re.recipeingredientlist.Add(NewRecipeIngredient)

        re.recipemethodlist = New ObjectModel.ObservableCollection(Of Recipes.RecipeMethod)
        re.recipemethodlist.Add(NewRecipeMethod)
        PopulateRecipeCategories()
        mw.exgeneral.IsExpanded = My.Settings.expandgeneral
        mw.excategories.IsExpanded = My.Settings.expandcategories
        mw.exingredients.IsExpanded = My.Settings.expandingredients
        mw.exmethods.IsExpanded = My.Settings.expandmethods
        mw.methods.ItemsSource = Nothing
        mw.methods.ItemsSource = re.recipemethodlist
        mw.ingrgrid.ItemsSource = Nothing
        mw.ingrgrid.ItemsSource = re.recipeingredientlist
        mw.maintrecipe.DataContext = Nothing
        mw.maintrecipe.DataContext = re.recipeheader
        mw.maintrecipe.Visibility = Visibility.Visible
        mw.noserved.IsEnabled = True
        mw.recipename.Focus()
        mw.maintrecipe.Background.Opacity = bgimageopacity
        ' The panel takes the background image at the configured opacity, and the body grid behind
        ' it is made fully transparent.
        mw.AppBodyGrid.Background.Opacity = 0
        appbodyopen = True
    End Function

    Public Function InsertNewRecipe() As Boolean
        Dim myCommand As OleDb.OleDbCommand
        InsertNewRecipe = False
        If VerifyRecipeFields() = False Then
            Exit Function
        End If
        ' InsertRecipeHeader returning 0 is treated as failure.
        If re.InsertRecipeHeader = 0 Then
            mw.messages.Text = "Add New Recipe Error. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If

        ' The new id is looked up by recipe name. VerifyRecipeFields rejects names that match
        ' another recipe after trimming and lowercasing, so the name identifies the row just
        ' inserted.
        myCommand = New OleDb.OleDbCommand("GetRecipeId", DbCommon.conn)
        myCommand.Parameters.AddWithValue("@Recipe Name", re.recipeheader.recipename)
        myCommand.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = myCommand.ExecuteReader()
        DbCommon.rdr.Read()
        ' The child inserts below need this id, so it must be set before methods, ingredients and
        ' categories are written.
        re.recipeheader.recipeid = DbCommon.rdr("RecipeId")

        If re.InsertRecipeMethods = False Then
            mw.messages.Text = "Insert recipe methods failed"
            Beep()
            Exit Function
        End If
        If re.InsertRecipeIngredients = False Then
            mw.messages.Text = "Insert recipe ingredients failed"
            Beep()
            Exit Function
        End If
        If re.InsertRecipeCategories = False Then
            mw.messages.Text = "Error inserting recipe categories. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If
        ReadRecipeNameList()
        InsertRecipeCategories(re.recipecategories)
        mw.messages.Text = "New recipe added successfully"
        Return True
    End Function

    Public Function ReadRecipe() As Boolean
        ReadRecipe = False
        ' A stored recipe has an id, so saves from here on update it.
        insertorupdate = True
        currentfunctionname = "recipe"
        mw.messages.Text = ""
        datahaschanged = False
        mw.excategories.IsExpanded = True
        mw.maintrecipe.Visibility = Visibility.Visible

        If re.ReadRecipeComponents = False Then
            mw.messages.Text = DbCommon.dberrormsg
            Beep()
            Exit Function
        End If

        ' Called with the header's id after ReadRecipeComponents has succeeded.
        If re.ReadRecipeCategories(re.recipeheader.recipeid) = False Then
            mw.messages.Text = "Error reading recipe categories. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If
        PopulateRecipeCategories()
        mw.noserved.Text = re.recipeheader.numberofpeople.ToString
        mw.exgeneral.IsExpanded = My.Settings.expandgeneral
        mw.excategories.IsExpanded = My.Settings.expandcategories
        mw.exingredients.IsExpanded = My.Settings.expandingredients
        mw.exmethods.IsExpanded = My.Settings.expandmethods
        mw.maintrecipe.DataContext = re.recipeheader
        mw.methods.ItemsSource = re.recipemethodlist
        mw.ingrgrid.ItemsSource = re.recipeingredientlist
        mw.recipename.Focus() 'This is a bug fix for a missing background image - goes away once typing is commenced
        mw.noserved.IsEnabled = True
        mw.maintrecipe.Background.Opacity = bgimageopacity
        mw.AppBodyGrid.Background.Opacity = 0
        appbodyopen = True
        Return True
    End Function

    Public Sub RemoveRecipeCategory()
        Dim rcat As Recipes.Categories
        rcat = DirectCast(mw.rcategories.SelectedItem, Recipes.Categories)
        ' With nothing selected, rcat is Nothing and Remove finds no match, so the list is
        ' unchanged. The changed flag is still set.
        re.recipecategories.Remove(rcat)
        datahaschanged = True
    End Sub

    Public Function SaveRecipe() As Boolean
        SaveRecipe = False
        mw.messages.Text = ""
        mw.messages.Focus()
        If insertorupdate = False Then 'Insert New Recipe
            If Not InsertNewRecipe() Then
                Exit Function
            End If
        Else
            If Not UpdateRecipe() Then
                Exit Function
            End If
        End If
        ' A new collection is built so that later edits to recipecategories do not change this
        ' record of the categories as saved. The category objects themselves are shared between
        ' the two lists.
        re.oldrecipecategories = New ObjectModel.ObservableCollection(Of Recipes.Categories)
        For Each rc As Recipes.Categories In re.recipecategories
            re.oldrecipecategories.Add(rc)
        Next
        ' After a successful insert the recipe now has an id, so a second save in the same session
        ' updates the recipe.
        insertorupdate = True
        datahaschanged = False
        Return True
    End Function

    Public Function RecipeHasCategories() As Boolean
        RecipeHasCategories = False


    End Function

    Private Function UpdateRecipe() As Boolean
        UpdateRecipe = False
        mw.messages.Focus()
        If VerifyRecipeFields() = False Then
            Exit Function
        End If
        If re.UpdateRecipeHeader = 0 Then
            mw.messages.Text = "Recipe Update Error" & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If

        ' Each child table is replaced by deleting its rows and then inserting the current list,
        ' in the order methods, ingredients, categories. A failure stops the sequence, and the
        ' earlier steps stay done.
        If re.DeleteRecipeMethods = False Then
            mw.messages.Text = "Delete recipe methods failed"
            Beep()
            Exit Function
        End If
        If re.InsertRecipeMethods = False Then
            mw.messages.Text = "Insert recipe methods failed"
            Beep()
            Exit Function
        End If
        If re.DeleteRecipeIngredients = False Then
            mw.messages.Text = "Delete recipe ingredients failed"
            Beep()
            Exit Function
        End If
        If re.InsertRecipeIngredients = False Then
            mw.messages.Text = "Insert recipe ingredients failed"
            Beep()
            Exit Function
        End If
        If re.DeleteRecipeCategories = False Then
            mw.messages.Text = "Delete recipe categories failed"
            Beep()
            Exit Function
        End If
        If re.InsertRecipeCategories = False Then
            mw.messages.Text = "Error inserting recipe categories. " & DbCommon.dberrormsg
            Beep()
            Exit Function
        End If
        ReadRecipeNameList()
        ReadRecipeNameList()
        UpdateRecipeMenu()
        ' The category list passed here comes from GlobalData.mr.re, not from the field re of this
        ' instance.
        UpdateRecipeItemNames(GlobalData.mr.re.recipecategories)
        mw.messages.Text = "Recipe update successful"
        Return True
    End Function

    ''' <summary>
    ''' The checks run in a fixed order, and the first one that fails sets the message, beeps and
    ''' returns False. They are: at least one category, a non-blank name, a name unique among other
    ''' recipes, matched units and ingredients, and preparation text of at most 100 characters.
    ''' </summary>
    Private Function VerifyRecipeFields() As Boolean
        Dim curingred As RecipeIngredient
        Dim ingreditem As RecipeIngredient
        VerifyRecipeFields = False
        If re.recipecategories.Count = 0 Then
            mw.messages.Text = "Recipe should have at least one catogory."
            Beep()
            Exit Function
        End If
        If Trim(re.recipeheader.recipename) = "" Then
            Beep()
            mw.messages.Text = "No recipe name. Please enter a name."
            Exit Function
        End If

        For Each tmp As RecipeNames In RecipeNames.recipenamelist
            ' Names are compared after trimming and lowercasing, and the recipe's own entry is
            ' skipped by id. For example, " Soup" clashes with "soup" only when that entry has a
            ' different recipeid.
            If re.recipeheader.recipename.Trim.ToLower = tmp.recipename.Trim.ToLower And re.recipeheader.recipeid <> tmp.recipeid Then
                mw.messages.Text = "Duplicate recipe name. Please change name."
                Beep()
                Exit Function
            End If
        Next

        For Each curingred In re.recipeingredientlist
            ' A unit name with no unit id means the typed text matched no known unit. Rows with
            ' neither a name nor an id pass this check.
            If curingred.measurementunitid = Nothing And curingred.measurementunitname <> Nothing Then 'Non matching user quantity unit entered prior to save
                mw.messages.Text = "Invalid measurement unit.  Change before saving"
                Beep()
                Exit Function
            End If
        Next

        For Each curingred In re.recipeingredientlist
            If curingred.ingredientid = Nothing And curingred.ingredientname <> Nothing Then 'Non matching user ingredientname entered prior to save
                mw.messages.Text = "Invalid ingredient.  Change before saving"
                Beep()
                Exit Function
            End If
        Next

        For Each ingreditem In re.recipeingredientlist
            If ingreditem.preparation IsNot Nothing Then
                ' A preparation text of 100 characters passes and one of 101 characters is
                ' rejected. Nothing in preparation is allowed.
                If ingreditem.preparation.Length > 100 Then
                    mw.messages.Text = "Preparation description too long. Please change."
                    Beep()
                    Exit Function
                End If
            End If
        Next
        Return True
    End Function

End Class
