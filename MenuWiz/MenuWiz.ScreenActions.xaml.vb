' Event handlers for the MenuWiz ribbon window: context menus, buttons, list selections and
' data-grid cells of the template, menu and recipe screens. Most handlers read the clicked item's
' Name to choose an action and pass the work to mt, mb or mr. The handlers share window state:
' currentitemid and currentitemname hold the item being acted on, and datahaschanged records
' unsaved edits. Copy choices run in two steps: first a handler stores copyoption, sets
' currentcopyfunction and opens the rmenu drop-down, then rCatContext_Click applies the pick with
' mb.AddSelectedItem. Before another object is opened while appbodyopen is True,
' OpenMWObject(fclose) must return True.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports cyreTia
Imports mwControlsLib

#End Region

Partial Public Class MenuWiz
    Inherits System.Windows.Controls.Ribbon.RibbonWindow

#Region "TemplateMeals Context Actions"
    ''' <summary>
    ''' One handler serves every template-meal context item. Before it dispatches, it copies the
    ''' selected template meal's itemid and itemname into currentitemid and currentitemname. If
    ''' templatelb has no selection, those fields keep whatever an earlier handler stored.
    ''' </summary>
    Private Sub templatemeallbcontext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles mmorningtea.Click, _
       mlunch.Click, mdinner.Click, mbreakfast.Click, mafternooncoffee.Click, msupper.Click, deletemealitems.Click, deleteitem.Click, deletedaymeals.Click, deletemeal.Click, rsupper.Click, rmorningtea.Click, rlunch.Click, rdinner.Click, rbreakfast.Click, rafternooncoffee.Click, replaceitem.Click, addaftermeal.Click, addafteritem.Click

        Dim m As MenuItem = sender
        Dim tm As TemplateMeal = templatelb.SelectedItem

        If tm IsNot Nothing Then
            currentitemid = tm.itemid
            currentitemname = tm.itemname
        End If

        Select Case m.Name
            ' Copy choices do not change anything yet. They store which choice was made, switch to
            ' the Home tab and open rmenu so a recipe can be picked there. Setting
            ' currentcopyfunction to template is what lets rCatContext_Click act on that later
            ' pick.
            Case "addaftermeal", "addafteritem", "replaceitem"
                copyoption = m.Name
                currentcopyfunction = currentcopy.template
                Home.IsSelected = True
                rmenu.IsDropDownOpen = True
                datahaschanged = True
            Case "deletedaymeals"
                mt.DeleteDayMeals()
                datahaschanged = True
            Case "deletemealitems"
                mt.DeleteMealItems()
                datahaschanged = True
            Case "deleteitem"
                mt.DeleteSelectedTemplateDish()
                datahaschanged = True
            Case "deletemeal"
                mt.DeleteMeal()
                datahaschanged = True
            ' Meal-type and rename choices pass the clicked MenuItem itself rather than its name.
            Case "mbreakfast", "mlunch", "mdinner", "mmorningtea", "mafternooncoffee", "msupper"
                mt.AddMealType(sender)
                datahaschanged = True
            Case "rbreakfast", "rlunch", "rdinner", "rmorningtea", "rafternooncoffee", "rsupper"
                mt.RenameMeal(sender)
                datahaschanged = True
            ' Any other name falls through and does nothing, apart from the current-item update
            ' above.
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' Follows the same steps as rmenutemplate_MouseDoubleClick: any open body must close before a
    ''' new template is displayed.
    ''' </summary>
    Private Sub templatecontext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles addtemplate.Click
        If appbodyopen = True Then
            ' While an object body is open, the new template is shown only if OpenMWObject(fclose)
            ' returns True.
            If OpenMWObject(functiontype.fclose) = False Then Exit Sub
        End If
        mt.DisplayNewTemplate()
    End Sub

    Private Sub rmenutemplate_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles rmenutemplate.MouseDoubleClick
        If appbodyopen = True Then
            If OpenMWObject(functiontype.fclose) = False Then Exit Sub
        End If
        mt.DisplayNewTemplate()
    End Sub
    ''' <summary>
    ''' It has no Handles clause, so it runs only where it is attached as a Click handler. The
    ''' drop-down is closed before the delete.
    ''' </summary>
    Private Sub rmenutemplatecontext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        rmenutemplate.IsDropDownOpen = False
        mt.DeleteSelectedTemplate()
    End Sub
#End Region

#Region "Menu Button Actions"
    ''' <summary>
    ''' Messages are cleared first so that text from an earlier action does not stay on screen.
    ''' buildmenu is the only name handled. Nothing follows the BuildMenu call, so its result does
    ''' not change what this handler does.
    ''' </summary>
    Private Sub menubuttons_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles buildmenu.Click
        messages.Text = ""
        Select Case CType(sender, Button).Name
            Case "buildmenu"
                If mb.BuildMenu = False Then
                    Exit Sub
                End If
        End Select
    End Sub

    Private Sub menucatcontext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cm As MenuItem = sender
        ' The drop-down is closed before either choice runs.
        rmenumenu.IsDropDownOpen = False


        Dim pdlg As PrintDlg

        Select Case cm.Name
            Case "menudelete"
                mb.DeleteSelectedMenu()
            Case "menuprint"
                printcandidate = printenum.menu
                pdlg = New PrintDlg()
                ' Owner ties the dialog to the main window mw, and ShowInTaskbar False keeps it
                ' out of the taskbar.
                With pdlg
                    .Owner = mw
                    .ShowInTaskbar = False
                    .WindowStyle = WindowStyle.SingleBorderWindow
                End With
        End Select

    End Sub

    Private Sub menucontext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dafternooncoffee.Click, dsupper.Click, dmorningtea.Click, dlunch.Click, ddinner.Click, dbreakfast.Click, caddrecipe.Click, cafternooncoffee.Click, cdeleterecipe.Click, cdeletemealtype.Click, cbreakfast.Click, clunch.Click, cdinner.Click, cmorningtea.Click, crenamemealtype.Click, csupper.Click, cmethods.Click, cdisplayrecipe.Click, creplacerecipe.Click, creplacefromsource.Click
        ' origpos indexes mb.bm.MenuViewlist for the cases that read a row (replace from source,
        ' display, methods). Those cases need a row to be selected, because SelectedIndex is -1
        ' when none is.
        Dim origpos As Integer = mw.menulb.SelectedIndex

        Select Case CType(sender, MenuItem).Name
            Case "cbreakfast", "clunch", "cdinner", "cmorningtea", "cafternooncoffee", "csupper"
                mb.AddMealType(sender)
                datahaschanged = True
            Case "dbreakfast", "dlunch", "ddinner", "dmorningtea", "dafternooncoffee", "dsupper"
                mb.RenameMeal(sender)
                datahaschanged = True
            ' This uses the same two-step copy as the template screen. Here currentcopyfunction is
            ' set to menu, so the pick made from rmenu applies to the menu rather than a template.
            Case "caddrecipe", "creplacerecipe"
                copyoption = CType(sender, MenuItem).Name
                Home.IsSelected = True
                currentcopyfunction = currentcopy.menu
                rmenu.IsDropDownOpen = True
                datahaschanged = True
            Case "creplacefromsource"
                ' The row's category becomes the current item, and AddSelectedItem(category, replace) replaces
                ' the row from it. These are the same arguments as the "catreplacemenuitem"
                ' choice.
                currentitemid = mb.bm.MenuViewlist(origpos).categoryid
                mb.AddSelectedItem(itmtype.category, addoption.replace)
            ' Both delete choices end in the same call, which acts on the selected row whatever
            ' its level.
            Case "cdeleterecipe", "cdeletemealtype"
                mb.DeleteSelectedItem()
                datahaschanged = True
            Case "cdisplayrecipe"
                DisplayRecipe(mb.bm.MenuViewlist(origpos).itemid)
            Case "cmethods"
                ' A meal row carries its meal id only once the menu is saved.
                If datahaschanged AndAlso Not OpenMWObject(functiontype.fsave) Then Exit Sub
                ' The dialog receives the row's item id and name, the menu's numberofpeople and
                ' the date FindItemDate finds for that row position. Exit Sub leaves the handler
                ' straight after the dialog is set up.
                Dim dt As Date = mb.FindItemDate(origpos)
                mmdlg = New MtnCookIns(mb.bm.MenuViewlist(origpos).itemid, mb.bm.MenuViewlist(origpos).itemname, mb.bm.numberofpeople, dt)
                With mmdlg
                    .Owner = mw
                    .ShowInTaskbar = False
                    .WindowStyle = WindowStyle.SingleBorderWindow
                End With
                Exit Sub
        End Select

    End Sub

    ''' <summary>
    ''' This works on the items of btemplateitemscat's context menu, not on a menu of menuitems.
    ''' Each entry is collapsed, then shown again unless the "menu" function is active and
    ''' currentitemid equals mb.bm.menuid. For example, with currentfunctionname "menu" and both ids
    ''' 12, every entry stays hidden. In any other function, every entry is shown.
    ''' </summary>
    Private Sub menuitems_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles menuitems.ContextMenuOpening
        For Each mnu As MenuItem In btemplateitemscat.ContextMenu.Items
            mnu.Visibility = Visibility.Collapsed
            If currentfunctionname = "menu" Then
                If currentitemid <> mb.bm.menuid Then
                    mnu.Visibility = Visibility.Visible
                End If
            Else
                mnu.Visibility = Visibility.Visible
            End If
        Next
    End Sub

    ''' <summary>
    ''' A right-click on a TextBlock is matched to a menu by its text. The loop compares the text
    ''' with each menuname in mwMenus.menulist and takes the first match, so duplicate names resolve
    ''' to the earliest entry. If nothing matches, currentitemid and currentitemname are left
    ''' unchanged.
    ''' </summary>
    Private Sub menuitems_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles menuitems.MouseRightButtonUp
        Dim cs As TextBlock = e.OriginalSource
        Dim m As mwMenus
        If cs IsNot Nothing Then
            For Each m In mwMenus.menulist
                If m.menuname = cs.Text Then
                    currentitemid = m.menuid
                    currentitemname = m.menuname
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Picking a menu closes any open body and then reads that menu. The selection is then cleared
    ''' so the same menu can be picked again. Clearing it raises this event again with no item,
    ''' which the Nothing check ignores. If OpenMWObject refuses the close, Exit Sub skips the
    ''' clearing and the selection stays.
    ''' </summary>
    Private Sub menuitems_SelectionChanged(sender As Object, e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles menuitems.SelectionChanged
        Dim m As mwMenus = CType(Me.menuitems.SelectedItem, mwMenus)
        If m IsNot Nothing Then
            If appbodyopen = True Then
                If OpenMWObject(functiontype.fclose) = False Then Exit Sub
            End If
            mb.ReadSelectedMenu(m)
        End If
        Me.menuitems.SelectedItem = Nothing
    End Sub
#End Region

#Region "Menu Screen Actions"
#Region "Menu List Box Actions"
    Private Sub menulb_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles menulb.ContextMenuOpening
        Dim itm As Object
        Dim selitem As Integer
        Dim mnu As MenuItem
        Dim mnuname As String
        Dim itmlev As String = ""
        Dim cm As Structures.contextmenuentry

        ' Every entry is collapsed first, so an entry is shown only when contextbmenutab has a
        ' matching row.
        For Each itm In Me.menulb.ContextMenu.Items
            itm.Visibility = Visibility.Collapsed
        Next

        selitem = mw.menulb.SelectedIndex
        ' With no row selected, setting Handled stops the context menu from opening at all.
        If selitem = -1 Then
            e.Handled = True
            Exit Sub
        Else
            itmlev = mb.bm.MenuViewlist(selitem).listlevel
        End If

        ' An entry is shown when a contextbmenutab row has both the selected row's listlevel and
        ' the entry's Name. creplacefromsource is the exception: it is shown only for rows whose
        ' categoryid is not -1, and it gets a header built from that category.
        For Each mnu In Me.menulb.ContextMenu.Items
            mnuname = mnu.Name
            For Each cm In contextbmenutab
                If cm.entrytype = itmlev And cm.entryname = mnuname Then
                    If cm.entryname = "creplacefromsource" Then
                        Dim ctv As Integer = mb.bm.MenuViewlist(selitem).categoryid
                        If ctv <> -1 Then 'if a recipe then enable replace from source
                            Dim cat As cyreTia.Recipes.Categories = mc.FindCategory(ctv)
                            Dim mnutitle As String = cat.categoriesname
                            ' A parent of -1 means the category has no parent, so only its own
                            ' name is used. Otherwise the header reads, for example, "Replace with
                            ' recipe from category Desserts - Cakes".
                            If cat.parent <> -1 Then
                                mnutitle = cat.parentname & " - " & cat.categoriesname
                            End If
                            mnu.Header = "Replace with recipe from category " & mnutitle
                            mnu.Visibility = Visibility.Visible
                        End If
                    Else
                        mnu.Visibility = Visibility.Visible
                    End If
                End If
            Next
        Next
    End Sub

#End Region
#Region "Menu Templates Screen Actions"
    Private Sub displaytemplates_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles displaytemplates.Click
        mt.BuildTemplateMealList()
    End Sub
    ''' <summary>
    ''' Any key pressed without Control marks the data as changed, while Control shortcuts such as
    ''' Ctrl+C do not. The test is for Control alone, so Ctrl+Shift combinations still count as
    ''' changes.
    ''' </summary>
    Private Sub maintmenu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles maintmenu.KeyDown
        If Keyboard.Modifiers <> ModifierKeys.Control Then
            datahaschanged = True
        End If
    End Sub

    Private Sub menutemplateused_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles menutemplateused.SelectionChanged
        mb.MenuTemplateChanged(sender)
    End Sub

    ''' <summary>
    ''' There are two entry points for the same action. This one gets the item name from a routed
    ''' property-changed event's NewValue, and IngredientContext_Click uses the clicked MenuItem's
    ''' Name. Both then call IngredientContextAction.
    ''' </summary>
    Public Sub IngredientCellContext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of String))
        'Name is the name of the called popup item from context menu
        Dim mnuname As String = e.NewValue

        IngredientContextAction(mnuname)

    End Sub

    Public Sub IngredientContext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Name is the name of the called popup item from context menu
        Dim mnuname As String = CType(sender, MenuItem).Name

        IngredientContextAction(mnuname)

    End Sub
    ''' <summary>
    ''' The current row is selected first. If it is the last row of recipeingredientlist, an empty
    ''' RecipeIngredient is appended and the first cell of that row gets focus. For example, with 3
    ''' rows and selidx 2, the list grows to 4. With an empty list and no selection, selidx -1 also
    ''' equals Count - 1, so a row is added then too.
    ''' </summary>
    Private Sub IngredientGridCell_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cell As DataGridCell = sender
        Dim txtbx As TextBox

        Me.ingrgrid.SelectedItem = Me.ingrgrid.CurrentItem
        Dim selidx As Integer = Me.ingrgrid.SelectedIndex
        If selidx = mr.re.recipeingredientlist.Count - 1 Then
            Dim rbr As New Recipes.RecipeIngredient
            mr.re.recipeingredientlist.Add(rbr)
            cell = GetCell(ingrgrid, selidx, 0)
            cell.Focus()
        Else
            If Me.ingrgrid.CurrentItem IsNot Nothing Then
                ' Row objects of any other type are skipped. For a RecipeIngredient row, the
                ' cell's TextBox gets focus and all its text is selected, so typing replaces it.
                If Me.ingrgrid.CurrentItem.GetType().Name = "RecipeIngredient" Then
                    txtbx = FindVisualChild(Of TextBox)(cell)
                    If txtbx IsNot Nothing Then
                        If Not txtbx.IsFocused Then
                            txtbx.Focus()
                        End If
                        txtbx.Select(0, txtbx.Text.Length)
                    End If
                End If
            End If
        End If

    End Sub
 
    ''' <summary>
    ''' A picked ingredient with id -1 is rejected with a message. Otherwise the selected row takes
    ''' the ingredient's id and its singular or plural name, and the data is marked as changed.
    ''' </summary>
    Public Sub IngredientPicked(ByVal Sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD))

        Dim ingr As DbCommon.IngredientRD = e.NewValue
        If ingr.ingr.ingredientid <> -1 Then
            Dim ri As Recipes.RecipeIngredient = mw.ingrgrid.SelectedItem
            Dim selitemidx As Integer = mw.ingrgrid.SelectedIndex
            ' When a row is selected, the ingredient cell (column 2) gets a black, zero-thickness
            ' border.
            If selitemidx <> -1 Then
                Dim cell1 As DataGridCell = GetCell(mw.ingrgrid, selitemidx, 2)
                cell1.BorderBrush = Brushes.Black
                cell1.BorderThickness = New Thickness(0)
            End If
            If ri IsNot Nothing Then
                ri.ingredientid = ingr.ingr.ingredientid
                ' Here a plural value of -1 selects the plural name.
                If ingr.plural = -1 Then
                    ri.pluralind = 1
                    ri.ingredientname = ingr.ingr.plural
                Else
                    ri.pluralind = 0
                    ri.ingredientname = ingr.ingr.ingredientname
                End If
            End If
            datahaschanged = True
        Else
            messages.Text = "Invalid Ingredient"
        End If

    End Sub

    ''' <summary>
    ''' Control+U copies the symbol gallery's selected value to the clipboard as text. Other keys
    ''' pressed with Control change nothing, and keys pressed without Control mark the data as
    ''' changed.
    ''' </summary>
    Private Sub maintrecipe_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles maintrecipe.KeyDown
        messages.Text = ""
        If Keyboard.Modifiers <> ModifierKeys.Control Then
            datahaschanged = True
        Else
            If e.Key = Key.U Then
                Clipboard.SetData(DataFormats.Text, mw.symbgal.SelectedValue)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This matches IngredientGridCell_GotFocus, except that Exit Sub follows the added row. So
    ''' e.Handled is set only on the path where the cell's TextBox is focused and selected.
    ''' </summary>
    Private Sub MeasurementGridCell_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cell As DataGridCell = sender
        Dim txtbx As TextBox

        Me.ingrgrid.SelectedItem = Me.ingrgrid.CurrentItem
        Dim selidx As Integer = Me.ingrgrid.SelectedIndex
        If selidx = mr.re.recipeingredientlist.Count - 1 Then
            Dim rbr As New Recipes.RecipeIngredient
            mr.re.recipeingredientlist.Add(rbr)
            cell = GetCell(ingrgrid, selidx, 0)
            cell.Focus()
            Exit Sub
        Else
            If Me.ingrgrid.CurrentItem IsNot Nothing Then
                If Me.ingrgrid.CurrentItem.GetType().Name = "RecipeIngredient" Then
                    txtbx = FindVisualChild(Of TextBox)(cell)
                    If txtbx IsNot Nothing Then
                        If Not txtbx.IsFocused Then
                            txtbx.Focus()
                        End If
                        txtbx.Select(0, txtbx.Text.Length)
                    End If
                End If
            End If
        End If
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Focus moves to the TextBox inside the method cell, if it has one.
    ''' </summary>
    Private Sub MethodCell_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cell As DataGridCell = sender
        Dim txtbx As TextBox

        txtbx = FindVisualChild(Of TextBox)(cell)
        If txtbx IsNot Nothing Then
            Keyboard.Focus(txtbx)
        End If

    End Sub
    ''' <summary>
    ''' Each of the three choices acts through mr. datahaschanged is set even if the name matches
    ''' none of them.
    ''' </summary>
    Private Sub MethodContext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles addmethodbefore.Click, deletemethod.Click, addmethodafter.Click
        Dim mnuname As String = CType(sender, MenuItem).Name
        Select Case mnuname
            Case "addmethodbefore"
                mr.csAddMethodBefore()
            Case "addmethodafter"
                mr.csAddMethodAfter()
            Case "deletemethod"
                mr.csDeleteMethod()
        End Select
        datahaschanged = True
    End Sub

    Private Sub methods_ContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles methods.ContextMenuOpening

    End Sub

    ''' <summary>
    ''' As with ingredients, focusing the last method row appends an empty RecipeMethod, so there is
    ''' always a row below to type into.
    ''' </summary>
    Public Sub Method_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Me.methods.SelectedItem = Me.methods.CurrentItem

        Dim selidx As Integer = Me.methods.SelectedIndex
        If selidx = mr.re.recipemethodlist.Count - 1 Then
            Dim rbr As New Recipes.RecipeMethod
            mr.re.recipemethodlist.Add(rbr)
        End If
        e.Handled = True

    End Sub

    ''' <summary>
    ''' A picked measurement unit with id -1 is rejected. Otherwise the unit cell (column 1) gets a
    ''' zero-thickness border. A plural flag of 1 stores the unit's plural name and sets
    ''' measurementplural to 1.
    ''' </summary>
    Public Sub MuPicked(ByVal Sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of DbCommon.MuRD))

        Dim mu As DbCommon.MuRD = e.NewValue
        messages.Text = ""
        If e.NewValue.mur.measurementunitid <> -1 Then
            Dim ri As Recipes.RecipeIngredient = mw.ingrgrid.SelectedItem
            Dim selitemidx As Integer = mw.ingrgrid.SelectedIndex
            Dim cell1 As DataGridCell = GetCell(mw.ingrgrid, selitemidx, 1)
            cell1.BorderBrush = Brushes.Black
            cell1.BorderThickness = New Thickness(0)
            If ri IsNot Nothing Then
                ri.measurementunitid = mu.mur.measurementunitid
                If mu.plural = 1 Then
                    ri.measurementplural = 1
                    ri.measurementunitname = mu.mur.measurementunitplural
                Else
                    ri.measurementplural = 0
                    ri.measurementunitname = mu.mur.measurementunitname
                End If
            End If
            datahaschanged = True
        Else
            messages.Text = "Invalid Measurement Unit"
        End If
    End Sub

#Region "Nr Serves Actions"
    ''' <summary>
    ''' Both closing the drop-down and leaving the box pass the text to ChangeNumberOfPeople, so
    ''' typed and picked values both take effect. One edit can therefore trigger the call twice.
    ''' </summary>
    Private Sub noserved_DropDownClosed(ByVal sender As Object, ByVal e As System.EventArgs) Handles noserved.DropDownClosed
        mr.ChangeNumberOfPeople(noserved.Text)
    End Sub
    Private Sub noserved_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles noserved.LostFocus
        mr.ChangeNumberOfPeople(noserved.Text)
    End Sub
#End Region

    ''' <summary>
    ''' Only the text is copied into noserved here. ChangeNumberOfPeople runs when noserved itself
    ''' loses focus or its drop-down closes.
    ''' </summary>
    Private Sub numberofpeople_LostFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles numberofpeople.LostFocus
        Dim tb As TextBox = CType(sender, TextBox)
        noserved.Text = tb.Text
    End Sub

    ''' <summary>
    ''' The cell's TextBox gets focus only if it does not already have it. Its text is then selected
    ''' so a new quantity replaces the old one.
    ''' </summary>
    Private Sub QuantityCell_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cell As DataGridCell = sender
        Dim txtbx As TextBox

        txtbx = FindVisualChild(Of TextBox)(cell)
        If txtbx IsNot Nothing Then
            If txtbx.IsFocused Then
            Else
                Keyboard.Focus(txtbx)
            End If
            txtbx.Select(0, txtbx.Text.Length)
            e.Handled = True
        End If

    End Sub
    ''' <summary>
    ''' The quantity is checked as focus is about to leave. QtyToFraction returns "-1" for text it
    ''' cannot convert, and in that case the handler shows a message, beeps and sets Handled. On
    ''' this preview event, setting Handled cancels the focus change, so the invalid cell keeps
    ''' focus.
    ''' </summary>
    Private Sub QuantityCell_PreviewLostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Dim cell As DataGridCell = sender
        Dim txtbx As TextBox

        txtbx = FindVisualChild(Of TextBox)(cell)
        If txtbx IsNot Nothing Then
            Dim s As String = txtbx.Text
            s = QtyToFraction(s)
            If s = "-1" Then
                messages.Text = "Invalid character in Quantity field"
                txtbx.Focus()
                Beep()
                e.Handled = True
            Else
                ' A valid entry is written back in the converted form, and is what a change of
                ' the number of people scales.
                txtbx.Text = s
                CType(cell.DataContext, Recipes.RecipeIngredient).realquantity = QtyToDecimal(s)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Focusing a TextBox in the last ingredient row appends an empty RecipeIngredient, the same as
    ''' the cell focus handlers.
    ''' </summary>
    Public Sub TextBox_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)
        Me.ingrgrid.SelectedItem = Me.ingrgrid.CurrentItem

        Dim selidx As Integer = Me.ingrgrid.SelectedIndex
        If selidx = mr.re.recipeingredientlist.Count - 1 Then
            Dim ri As New Recipes.RecipeIngredient
            mr.re.recipeingredientlist.Add(ri)
        End If
        e.Handled = True

    End Sub

    Public Sub TextBox1_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Focus moves to the TextBox inside the cell, if it has one.
    ''' </summary>
    Private Sub TextColumnCell_GotFocus(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim cell As DataGridCell = sender
        Dim txtbx As TextBox

        txtbx = FindVisualChild(Of TextBox)(cell)
        If txtbx IsNot Nothing Then
            Keyboard.Focus(txtbx)
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' The MenuItem's Tag becomes currentitemid and its Header becomes currentitemname.
    ''' rCatContext_Click then acts on this item.
    ''' </summary>
    Public Sub rCatContext_rbPreviewMouseUp(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Called when a recipe was clicked on with right mouse button
        'Name is the name of the called popup item from context menu
        currentitemid = CStr(CType(sender, MenuItem).Tag)
        currentitemname = CStr(CType(sender, MenuItem).Header)
    End Sub

    ''' <summary>
    ''' This completes a copy that an earlier choice started. It does nothing while
    ''' currentcopyfunction is none. The three names map to replace, before and after, and any other
    ''' name does nothing. currentcopyfunction is not reset here, so it stays set for later picks.
    ''' </summary>
    Public Sub rCatContext_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        'Called when a choice was made in context menu
        'Name is the name of the called popup item from context menu
        If currentcopyfunction = currentcopy.none Then
            Exit Sub 'do nothing if nothing selected
        End If
        Dim mnuname As String = CType(sender, MenuItem).Name
        rmenu.IsDropDownOpen = False

        Select Case mnuname
            Case "catreplacemenuitem"
                mb.AddSelectedItem(itmtype.category, addoption.replace)
            Case "catbeforemenuitem"
                mb.AddSelectedItem(itmtype.category, addoption.before)
            Case "cataftermenuitem"
                mb.AddSelectedItem(itmtype.category, addoption.after)
        End Select

    End Sub


#End Region
#End Region
    End Class
