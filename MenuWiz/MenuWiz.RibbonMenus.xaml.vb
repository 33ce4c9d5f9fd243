' Handles the main window's ribbon and context-menu events for recipes, menus, shopping lists and
' cooking instructions, passing each action to the shared objects in GlobalData (mr, mb, mt, sl,
' ex) or to GlobalCode. Many handlers first call OpenMWObject(functiontype.fclose) when
' appbodyopen is set and stop if it returns False, so the open item is closed before another is
' loaded. Right-button-up and preview-mouse-up handlers record currentitemid and currentitemname,
' and the later delete, display, print and copy clicks act on that recorded item. Context-menu
' Opening handlers collapse items and then reveal only those that suit currentfunctionname and the
' current item. A copy mode in currentcopyfunction, together with copyoption, makes a pick in the
' recipe dropdown insert that item into a template or menu instead of opening it. Option Strict
' Off lets loosely typed values such as Tag, Header and Object loop variables be compared and
' assigned through late binding.
Option Strict Off
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Controls.Ribbon
Imports cyreTia

Partial Public Class MenuWiz
    Inherits RibbonWindow

    ''' <summary>
    ''' Shows the three category insert items only while the menu function is current and the
    ''' selected menulb row is at recipe level. Example: SelectedIndex 3 with listlevel lvlrecipe
    ''' keeps p at 3 and reveals replace, before and after; a row at any other level sets p to -1
    ''' and all items stay hidden.
    ''' </summary>
    Public Sub rCatContext_Opening(sender As Object, e As RoutedEventArgs)
        Dim ctx As ContextMenu
        ctx = CType(GlobalData.mw.FindResource("rCatContextMenu"), ContextMenu)
        Dim coll As Object, mi As MenuItem
        Dim p As Integer

        ' Collapsing everything first means every early exit, including a closed app body or
        ' another function name, leaves an empty menu.
        For Each coll In ctx.Items
            coll.Visibility = Visibility.Collapsed
        Next
        If Not GlobalData.appbodyopen Then Return

        Select Case GlobalData.currentfunctionname
            Case "menu"
                p = menulb.SelectedIndex
                If p <> -1 Then
                    ' Rows at other levels cannot be replaced or have items inserted around them,
                    ' so they count as no selection.
                    If GlobalData.mb.bm.MenuViewlist.Item(p).listlevel <> mwMenus.levelno.lvlrecipe Then p = -1
                End If
                For Each mi In ctx.Items
                    If p <> -1 Then
                        Select Case mi.Name
                            Case "catreplacemenuitem", "catbeforemenuitem", "cataftermenuitem"
                                mi.Visibility = Visibility.Visible
                        End Select
                    End If
                Next

        End Select

    End Sub
    ''' <summary>
    ''' Any double-click on the categories list removes a recipe category through mr; the event
    ''' arguments are not used.
    ''' </summary>
    Public Sub rcategories_MouseDoubleClick(ByVal Sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        GlobalData.mr.RemoveRecipeCategory()

    End Sub
    ''' <summary>
    ''' Opens the recipe whose id is held in the clicked item's Tag. If a copy mode is set, the
    ''' click only clears that mode and loads nothing.
    ''' </summary>
    Public Sub rmenu_Click(sender As Object, e As RoutedEventArgs)

        messages.Text = ""
        Dim rmn As RibbonMenuItem, s As String

        ' The exact runtime type name is compared, so clicks raised by the menu button or by any
        ' other element type are ignored.
        s = sender.GetType.Name
        If GlobalData.currentcopyfunction <> currentcopy.none Then
            GlobalData.currentcopyfunction = currentcopy.none
            Return
        Else
            If s <> "RibbonMenuItem" Then
                Return
            End If
        End If

        rmn = CType(sender, RibbonMenuItem)
        If GlobalData.appbodyopen Then
            ' While an item is open in the app body, OpenMWObject(fclose) must return True before
            ' anything else is loaded. False abandons the click.
            If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
        End If
        ' Tag above zero marks a real recipe, while a zero or lower Tag marks the placeholder
        ' shown for an empty list. Example: Tag 42 with Header "Soup" fills a new header with id
        ' 42 and that name, and ReadRecipe loads it.
        If rmn.Tag > 0 Then
            ' A fresh RecipeHead keeps fields of the previously loaded recipe from reaching
            ' ReadRecipe.
            GlobalData.mr.re.recipeheader = New cyreTia.Recipes.RecipeHead
            GlobalData.mr.re.recipeheader.recipeid = rmn.Tag
            GlobalData.mr.re.recipeheader.recipename = rmn.Header
            GlobalData.mr.ReadRecipe()
        Else
            Beep()
            messages.Text = "No recipes"
        End If
        ' Marking the event handled stops the routed Click from bubbling up to handlers on
        ' enclosing elements.
        e.Handled = True

    End Sub
    ''' <summary>
    ''' Only the nrecipe item does anything: it closes any open item and then clears the recipe
    ''' fields for a new entry.
    ''' </summary>
    Public Sub rMenuContext_Click(sender As Object, e As RoutedEventArgs)

        Dim cn As String
        cn = CType(sender, MenuItem).Name
        Select Case cn
            Case "nrecipe"
                If GlobalData.appbodyopen Then
                    If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
                End If
                GlobalData.mr.InitRecipeFields()
        End Select

    End Sub
    ''' <summary>
    ''' Closing the dropdown cancels a pending copy, so the next pick opens the item instead of
    ''' copying it.
    ''' </summary>
    Private Sub rmenu_DropDownClosed(sender As Object, e As EventArgs) Handles rmenu.DropDownClosed
        GlobalData.currentcopyfunction = currentcopy.none
    End Sub

    Private Sub rmenumenu_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rmenumenu.MouseDoubleClick

        If GlobalData.appbodyopen Then
            If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
        End If
        GlobalData.mb.DisplayNewMenu()

    End Sub
    ''' <summary>
    ''' A double-click on the recipe ribbon menu starts a new recipe, like the nrecipe context item.
    ''' </summary>
    Private Sub rmenu_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rmenu.MouseDoubleClick
        If GlobalData.appbodyopen Then
            If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
        End If
        GlobalData.mr.InitRecipeFields()
    End Sub


    ''' <summary>
    ''' Records the picked item as the current item and, while a copy mode is set, inserts it into
    ''' the open template or menu as a category or a recipe. With no copy mode, only the current
    ''' item is recorded.
    ''' </summary>
    Public Sub rmenucategory_LeftButtonUp(sender As Object, e As RoutedEventArgs)
        messages.Text = ""
        Dim btype As Integer, b As RibbonMenuItem

        ' e.Source is the item the event came from, not the element the handler is attached to.
        b = CType(e.Source, RibbonMenuItem)
        If b.Tag > 0 Then
            currentitemid = b.Tag
            currentitemname = b.Header
        Else
            Beep()
            messages.Text = "No categories"
            ' A placeholder is nothing to copy; the current item is still an earlier one.
            Return
        End If
        ' This is a reference check: only an item whose image is the very catbmi object counts as
        ' a category, and every other item counts as a recipe.
        If b.ImageSource Is catbmi Then
            btype = itmtype.category
        Else
            btype = itmtype.recipe
        End If
        Select Case currentcopyfunction
            Case currentcopy.template      'template handling
                Select Case copyoption
                    ' Both after-options insert after the selection; an unknown copyoption adds
                    ' nothing but still ends the copy mode below.
                    Case "addaftermeal", "addafteritem"
                        GlobalData.mt.AddSelectedDish(btype, addoption.after)
                    Case "replaceitem"
                        GlobalData.mt.AddSelectedDish(btype, addoption.replace)
                End Select
                ' Ending the mode and closing the dropdown makes the next pick open an item
                ' normally.
                currentcopyfunction = currentcopy.none
                rmenu.IsDropDownOpen = False
                e.Handled = True
            Case currentcopy.menu      'menu handling
                Select Case copyoption
                    Case "caddrecipe"
                        ' Each branch passes the item type that matches btype, with the position
                        ' taken from copyoption.
                        If btype = itmtype.recipe Then
                            GlobalData.mb.AddSelectedItem(itmtype.recipe, addoption.after)
                        Else
                            GlobalData.mb.AddSelectedItem(itmtype.category, addoption.after)
                        End If
                    Case "creplacerecipe"
                        If btype = itmtype.recipe Then
                            GlobalData.mb.AddSelectedItem(itmtype.recipe, addoption.replace)
                        Else
                            GlobalData.mb.AddSelectedItem(itmtype.category, addoption.replace)
                        End If
                End Select
                currentcopyfunction = currentcopy.none
                rmenu.IsDropDownOpen = False
                e.Handled = True
        End Select

    End Sub
    ''' <summary>
    ''' Same close guard as the menu double-click, then a new empty menu is shown.
    ''' </summary>
    Private Sub rmmenu_Click(sender As Object, e As RoutedEventArgs)

        If GlobalData.appbodyopen Then
            If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
        End If
        GlobalData.mb.DisplayNewMenu()

    End Sub
    'Context menu handlers****************************************************************
    Public Sub rRecipe_Click(sender As Object, e As RoutedEventArgs)

        ' Acts on currentitemid, which rRecipeContext_rbPreviewMouseUp sets when the item is
        ' pressed; the dropdown is closed first.
        Dim cn As String, reportwin As PrintDlg

        cn = CType(sender, MenuItem).Name
        rmenu.IsDropDownOpen = False
        Select Case cn
            Case "delrecipe"        'delete selected recipe
                GlobalData.mr.DeleteSelectedRecipe()
            Case "disprecipe"       'display recipe
                ' Runs the DisplayRecipe routed command with the current item id as its parameter
                ' and no explicit target.
                mwCommands.DisplayRecipe.Execute(GlobalData.currentitemid, Nothing)
            Case "printrecipe"      'print selected recipe
                ' printcandidate tells the print dialog which kind of document to produce.
                GlobalData.printcandidate = printenum.recipe
                reportwin = New PrintDlg With {.Owner = GlobalData.mw, .ShowInTaskbar = False, .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow}
            Case "recreplacemenuitem"
                ' The three menu-item cases put the current recipe into the menu, replacing the
                ' selected row or going before or after it.
                GlobalData.mb.AddSelectedItem(itmtype.recipe, addoption.replace)
            Case "recbeforemenuitem"
                GlobalData.mb.AddSelectedItem(itmtype.recipe, addoption.before)
            Case "recaftermenuitem"
                GlobalData.mb.AddSelectedItem(itmtype.recipe, addoption.after)
            Case "exportrecipe"
                ' ex exists only in export mode, which is also the only time
                ' rRecipeContext_Opening shows exportrecipe.
                GlobalData.ex.AddRecipe()
        End Select

    End Sub
    Public Sub rRecipeContext_rbPreviewMouseUp(sender As Object, e As RoutedEventArgs)

        ' Preview mouse-up runs before the item's Click, so the id and name are already set when
        ' rRecipe_Click reads them.
        GlobalData.currentitemid = CType(sender, MenuItem).Tag
        GlobalData.currentitemname = CType(sender, MenuItem).Header
        Return

    End Sub

    ''' <summary>
    ''' In the recipe function, the delete, display and print items are hidden for the recipe
    ''' already loaded. Delete is also hidden in the template and menu functions. Example: with
    ''' recipe 7 loaded, right-clicking recipe 7 shows none of these three items, while
    ''' right-clicking recipe 9 shows all of them.
    ''' </summary>
    Public Sub rRecipeContext_Opening(sender As Object, e As RoutedEventArgs)
        Dim ctx As ContextMenu = CType(GlobalData.mw.FindResource("rRecipeContextMenu"), ContextMenu)
        Dim mi As MenuItem

        For Each mi In ctx.Items
            mi.Visibility = Visibility.Collapsed
            Select Case mi.Name
                Case "delrecipe"
                    'should be invisible if empty item
                    If currentfunctionname = "recipe" Then
                        ' currentitemid and recipeid may differ in type; Option Strict Off
                        ' converts them for the comparison.
                        If currentitemid <> GlobalData.mr.re.recipeheader.recipeid Then mi.Visibility = Visibility.Visible
                    ElseIf currentfunctionname = "template" Or currentfunctionname = "menu" Then
                        mi.Visibility = Visibility.Collapsed
                    Else
                        mi.Visibility = Visibility.Visible
                    End If
                Case "disprecipe", "printrecipe"
                    'should be invisible if empty item
                    If currentfunctionname = "recipe" Then
                        If currentitemid <> GlobalData.mr.re.recipeheader.recipeid Then mi.Visibility = Visibility.Visible
                    Else
                        mi.Visibility = Visibility.Visible
                    End If
                Case "exportrecipe"
                    'Not visible until export mode has been entered
                    If GlobalData.ex IsNot Nothing Then mi.Visibility = Visibility.Visible
            End Select
        Next
        If Not GlobalData.appbodyopen Then Return

    End Sub
    'Recipe ingredient handler****************************************************
    Private Sub dgrow_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs)
        ' The hovered row is passed to DisplayPopUp, which fills slpopup; MouseLeave closes it
        ' again.
        GlobalData.sl.DisplayPopUp(sender)
    End Sub
    Private Sub dgrow_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs)
        slpopup.IsOpen = False
    End Sub
    'Shopping list handler*******************************************************
    Private Sub maintslist_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles maintslist.KeyDown

        ' Only a bare Control modifier skips the flag; any other key, including navigation keys
        ' and Ctrl+Shift combinations, marks the shopping list as changed.
        If (Keyboard.Modifiers = ModifierKeys.Control) Then Return
        GlobalData.datahaschanged = True

    End Sub

    ''' <summary>
    ''' An ingredient id of -1 means no valid pick, so the brand and quantity boxes are cleared. A
    ''' valid pick is stored in sl.shl.ingredientrec, its default quantity and preferred brand are
    ''' filled in, the manual add button is enabled, and focus moves to the quantity box before
    ''' AddManualItem is run from sladdmanual.
    ''' </summary>
    Public Sub ManIngredientPicked(Sender As Object, e As RoutedPropertyChangedEventArgs(Of DbCommon.IngredientRD))
        Dim ingr As DbCommon.IngredientRD

        ingr = e.NewValue
        messages.Text = ""
        If ingr.ingr.ingredientid = -1 Then
            GlobalData.mw.messages.Text = "Invalid ingredient"
            GlobalData.mw.slmanualbrand.Text = ""
            slmanualqty.Text = ""
        Else
            GlobalData.sl.shl.ingredientrec = ingr.ingr
            slmanualqty.Text = GlobalData.sl.shl.ingredientrec.defaultquantity
            GlobalData.mw.slmanualbrand.Text = GlobalData.sl.shl.ingredientrec.preferredbrand
            GlobalData.mw.sladdmanual.IsEnabled = True
            GlobalData.mw.slmanualqty.Focus()
        End If

    End Sub
    ''' <summary>
    ''' The argument to ReadShopList selects the source of the list, as the case comments say.
    ''' </summary>
    Private Sub slbuttons_Click(sender As Object, e As RoutedEventArgs) Handles slgetmenu.Click, sladdregulars.Click, sladdmanual.Click

        messages.Text = ""
        Select Case CType(sender, Button).Name
            Case "sladdregulars"        'Add regular supplies
                GlobalData.sl.ReadShopList(2)
            Case "sladdmanual"          'Add manual listing
                GlobalData.sl.AddManualItem()
            Case "slgetmenu"            'Add all recipe ingredients from menu in menu name
                GlobalData.sl.ReadShopList(1)
        End Select
    End Sub
    ''' <summary>
    ''' Closes any open item and then starts a new shopping list.
    ''' </summary>
    Private Sub slcontext_Click(sender As Object, e As RoutedEventArgs)

        If GlobalData.appbodyopen Then
            If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
        End If
        GlobalData.sl.DisplayNewShopList()

    End Sub
    ''' <summary>
    ''' Finds the list whose full name equals the clicked text and stores its id as a string. The
    ''' first match wins, no match leaves the current item unchanged, and a click off a TextBlock is
    ''' ignored.
    ''' </summary>
    Private Sub slistitems_MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles slistitems.MouseRightButtonUp
        Dim tx As TextBlock = TryCast(e.OriginalSource, TextBlock)
        If tx Is Nothing Then Return
        For Each sl As ShoppingList In ShoppingList.slist
            If sl.slistfullname = CStr(tx.Text) Then
                GlobalData.currentitemid = CStr(sl.slistid)
                GlobalData.currentitemname = sl.slistfullname
                Exit For
            End If
        Next

    End Sub

    Private Sub rslist_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rslist.MouseDoubleClick
        If GlobalData.appbodyopen Then
            If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
        End If
        GlobalData.sl.DisplayNewShopList()

    End Sub
    'context menu code *****************************************************************
    Private Sub slistitemscontext_Click(sender As Object, e As RoutedEventArgs)
        ' Delete and print act on the list recorded by slistitems_MouseRightButtonUp.
        Dim cn As String, reportwin As PrintDlg

        cn = CType(sender, MenuItem).Name
        rslist.IsDropDownOpen = False
        Select Case cn
            Case "sldelete"     'delete selected shopping list
                GlobalData.sl.DeleteSelectedShoppingList()
            Case "slprint"
                GlobalData.printcandidate = printenum.shoppinglist
                reportwin = New PrintDlg With {.Owner = GlobalData.mw, .ShowInTaskbar = False, .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow}
        End Select

    End Sub
    ''' <summary>
    ''' In the shopping list function, delete and print are hidden for the list that is already
    ''' open; in every other function they are shown.
    ''' </summary>
    Private Sub slistitems_ContextMenuOpening(ByVal sender As Object, ByVal e As System.Windows.Controls.ContextMenuEventArgs) Handles slistitems.ContextMenuOpening
        Dim mi As MenuItem
        For Each mi In slistitemscat.ContextMenu.Items
            mi.Visibility = System.Windows.Visibility.Collapsed
            Select Case mi.Name
                Case "sldelete", "slprint"
                    'should be invisible if empty item
                    If currentfunctionname = "shoppinglist" Then
                        If currentitemid <> GlobalData.sl.shl.slistid Then
                            mi.Visibility = Visibility.Visible
                        Else
                            mi.Visibility = Visibility.Collapsed
                        End If
                    Else
                        mi.Visibility = Visibility.Visible
                    End If
            End Select
        Next

    End Sub
    ''' <summary>
    ''' Clearing the selection afterwards lets the same list be picked again. The SelectionChanged
    ''' raised by that clearing passes Nothing and is ignored by the check.
    ''' </summary>
    Private Sub slistitems_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles slistitems.SelectionChanged
        Dim shl As ShoppingList = CType(slistitems.SelectedItem, ShoppingList)
        If shl IsNot Nothing Then
            If GlobalData.appbodyopen Then
                If Not GlobalCode.OpenMWObject(functiontype.fclose) Then Return
            End If
            GlobalData.sl.ReadSelectedSList(shl)
        End If
        slistitems.SelectedItem = Nothing
    End Sub

    ''' <summary>
    ''' Any change of current cell marks the data as changed, even when nothing was edited.
    ''' </summary>
    Private Sub slitemgrid_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles slitemgrid.CurrentCellChanged

        GlobalData.datahaschanged = True

    End Sub

    Private Sub slshop_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles slshop.SelectionChanged

        GlobalData.sl.NewStoreSelected()

    End Sub
    '**********************************************************************************
    'Cooking Instructions Handlers
    '**********************************************************************************
    Private Sub cicontext_Click(sender As Object, e As RoutedEventArgs)

        ' Shows the cooking instructions view.
        GlobalCode.DisplayCookingInstructions()

    End Sub
    ''' <summary>
    ''' Delete and print act on the instructions recorded by rcitems_MouseRightButtonUp.
    ''' </summary>
    Private Sub ciitemscontext_Click(sender As Object, e As RoutedEventArgs)
        Dim cn As String, reportwin As PrintDlg

        cn = CType(sender, MenuItem).Name
        rcinstr.IsDropDownOpen = False
        Select Case cn
            Case "cidelete"     'delete selected cooking instructions
                GlobalCode.DeleteSelectedCi()
            Case "ciprint"
                GlobalData.printcandidate = printenum.cookinginstructions
                reportwin = New PrintDlg With {.Owner = GlobalData.mw, .ShowInTaskbar = False, .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow}
        End Select

    End Sub
    Private Sub rcinstr_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles rcinstr.MouseDoubleClick

        GlobalCode.DisplayCookingInstructions()

    End Sub

    ''' <summary>
    ''' Matches the clicked text against each meal's full name, as the shopping list version does;
    ''' the first match sets the current id and name.
    ''' </summary>
    Private Sub rcitems_MouseRightButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles rcitems.MouseRightButtonUp
        Dim tx As TextBlock = TryCast(e.OriginalSource, TextBlock)
        If tx Is Nothing Then Return
        For Each ci As cyreTia.CiHeader In CookIns.cooklist
            If ci.cimealfullname = CStr(tx.Text) Then
                GlobalData.currentitemid = CStr(ci.ciid)
                GlobalData.currentitemname = ci.cimealfullname
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the cooking instruction dialog from the header's meal id, name, number served and
    ''' date, and keeps it in GlobalData.mmdlg. The selection is then cleared so the same entry can
    ''' be picked again.
    ''' </summary>
    Private Sub rcitems_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Object)) Handles rcitems.SelectionChanged
        Dim ci As CiHeader = CType(rcitems.SelectedItem, CiHeader)
        If ci IsNot Nothing Then
            GlobalData.mmdlg = New MtnCookIns(ci.cimenumealid, ci.cimealname, ci.cinoserved, ci.cimealdate)
            With GlobalData.mmdlg
                .Owner = GlobalData.mw
                .ShowInTaskbar = False
                .WindowStyle = System.Windows.WindowStyle.SingleBorderWindow
            End With
        End If
        rcitems.SelectedItem = Nothing

    End Sub
End Class
