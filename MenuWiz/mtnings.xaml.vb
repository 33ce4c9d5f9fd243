' A WPF dialog for adding, updating and deleting ingredients together with their store locations.
' Choosing a name in the ipick picker calls ProcessNewSelection. A new name sets insert mode and
' an existing one sets update mode. The record in ingredientrec is bound to Grid1, its locations
' are built from the store and section lists, and it is saved through AddNewIngredient or
' ChangeIngredient. The datahaschanged flag is raised by edits and keystrokes and cleared whenever
' the screen and the record agree. CheckDataHasChanged reads this flag before a clear, a cancel or
' a close. The window's position and size are kept in My.Settings between sessions.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cyreTia

Class MaintainIngredients
    ''' <summary>
    ''' The record being edited and bound to Grid1. It is replaced on every selection and every
    ''' clear, and after an update it is stored into the shared Ingredient.ingredientlist.
    ''' </summary>
    Public ingredientrec As Ingredient
    ''' <summary>
    ''' After a successful add this holds the clone that was inserted. After a cancel it holds an
    ''' empty record with id -1.
    ''' </summary>
    Public newingredientrec As Ingredient
    ''' <summary>
    ''' Holds the sections of the currently selected store, so positions in the section list map
    ''' directly onto sh.storesectionslist.
    ''' </summary>
    Dim sh As New Shop
    Dim it As New ImportTrans
    Dim sl As New ShoppingList
    ''' <summary>
    ''' Set by the opener. When True, a successful add keeps the fields on screen and closes the
    ''' dialog.
    ''' </summary>
    Public calledfromrecipes As Boolean = False
    ''' <summary>
    ''' Unsaved-edit flag. Location edits, shopping list option changes and most keystrokes set it.
    ''' Loading, building, saving and clearing reset it.
    ''' </summary>
    Dim datahaschanged As Boolean = False
    ''' <summary>
    ''' False means insert and True means update. CheckDataHasChanged compares it with 0, so False
    ''' leads to AddNewIngredient.
    ''' </summary>
    Dim insertorupdate As Boolean = False
    Public Sub New()
        InitializeComponent()
        ' get last screen position from user settings
        Me.Left = My.Settings.inposx
        Me.Top = My.Settings.inposy
        Me.Width = My.Settings.inwidth
        Me.Height = My.Settings.inheight
        'set background image opacity
        Grid1.Background.Opacity = GlobalData.bgimageopacity
        ' Starts with an empty record and an empty location list, so the list is never Nothing
        ' when it is bound or appended to.
        ingredientrec = New Ingredient
        ingredientrec.ingredientlocationlist = New ObservableCollection(Of IngredientLocation)
        ' The buttons stay disabled until ProcessNewSelection chooses insert or update mode.
        deleteingredient.IsEnabled = False
        updateingredient.IsEnabled = False
        addingredient.IsEnabled = False
        EnableFields(False)
        datahaschanged = False
    End Sub
    Private Sub AddNewLocation()
        Dim ing As New IngredientLocation
        ' The store index is used without a check, so a store must be selected. A section is
        ' optional.
        ing.storeid = Shop.storelist(store.SelectedIndex).storeid
        ing.storename = Shop.storelist(store.SelectedIndex).storename
        ' With no section selected, the location keeps its default section name and id.
        If section.SelectedIndex > -1 Then
            ing.sectionname = sh.storesectionslist(section.SelectedIndex).sectionname
            ing.storesectionid = sh.storesectionslist(section.SelectedIndex).storesectionid
        End If
        ingredientrec.ingredientlocationlist.Add(ing)
        ' Rebinding the same collection makes the list redraw its rows. Every change to the
        ' locations follows this pattern.
        locations.ItemsSource = Nothing
        locations.ItemsSource = ingredientrec.ingredientlocationlist

        datahaschanged = True
    End Sub

    ''' <summary>
    ''' Fields are built into the clone newingredientrec, and that clone is what gets inserted.
    ''' Returns True only when the ingredient and its locations were both stored.
    ''' </summary>
    Private Function AddNewIngredient() As Boolean
        Dim ok As Boolean = False
        Dim newid As Integer
        ' Fields are built into a clone, so a failed insert leaves the on-screen record untouched.
        newingredientrec = ingredientrec.Clone
        BuildIngredientFields(newingredientrec)
        ' Any validation message is left in imsg and shown in ingmsg.
        If Not ingredientrec.VerifyIngredientFields(ingredientrec.ingredientname) Then
            ingmsg.Text = ingredientrec.imsg
            Beep()
        Else
            ' The returned id, or -1 on failure, is what the location rows are tied to.
            newid = newingredientrec.InsertNewIngredient
            If newid = -1 Then
                ingmsg.Text = "Ingredient not added."
                Beep()
            Else
                ' Locations are written only after the ingredient row exists, so they can carry
                ' newid.
                If Not newingredientrec.InsertIngredientLocations(newid) Then
                    ingmsg.Text = "Error adding ingredient locations."
                    Beep()
                Else
                    ' When opened from recipes the fields are kept and the dialog closes right
                    ' after a successful add, unless the add was made while it was closing.
                    If Not calledfromrecipes Then
                        ClearIngredientDlgFields()
                    End If
                    datahaschanged = False
                    ingmsg.Text = "Ingredient added successfully."
                    ' When Window_Closing triggers the save, ingdialogclosing is True, so Close is
                    ' not called again from inside the close.
                    If calledfromrecipes And Not DbCommon.ingdialogclosing Then
                        Me.Close()
                    End If
                    Return True
                End If
            End If
        End If
        ' Every failure path ends here with False.
        Return ok
    End Function

    ''' <summary>
    ''' The ByRef parameter hides the field, because callers pass either ingredientrec or the clone
    ''' newingredientrec. The flag is cleared because the screen values are now in the record.
    ''' </summary>
    Public Sub BuildIngredientFields(ByRef ingredientrec As Ingredient)

        ingredientrec.ingredientname = Trim(ingredientrec.ingredientname)
        ingredientrec.plural = Trim(plural.Text)
        ' Mapping: menuselected 0, regular 1, regularticked 2, manual 3. DisplayIngredient
        ' reverses it. If no option is checked, the stored value is left unchanged.
        If menuselected.IsChecked Then ingredientrec.appearsinshoppinglist = 0
        If regular.IsChecked Then ingredientrec.appearsinshoppinglist = 1
        If regularticked.IsChecked Then ingredientrec.appearsinshoppinglist = 2
        If manual.IsChecked Then ingredientrec.appearsinshoppinglist = 3
        datahaschanged = False
    End Sub

    Private Function ChangeIngredient() As Boolean
        Dim ok As Boolean = False
        Dim count As Integer
        BuildIngredientFields(ingredientrec)
        ' In update mode the name to validate and store comes from the rename box, so an update
        ' can also rename.
        If Not ingredientrec.VerifyIngredientFields(newingredientname.Text) Then
            ingmsg.Text = ingredientrec.imsg
            Beep()
        Else
            ' A count of -1 signals a database error.
            count = ingredientrec.UpdateExistingIngredient(newingredientname.Text)
            If count = -1 Then
                ingmsg.Text = "Database error. Ingredient not updated."
                Beep()
            Else
                ' Locations are replaced wholesale: every stored row is deleted, then the
                ' on-screen list is inserted.
                If Not ingredientrec.DeleteIngredientLocations Then
                    ingmsg.Text = "Database error. Error updating ingredient locations."
                    Beep()
                Else
                    If Not ingredientrec.InsertIngredientLocations(ingredientrec.ingredientid) Then
                        ingmsg.Text = "Database error. Error updating ingredient locations."
                        Beep()
                        ' The stored locations are gone, so the ones on screen are offered again.
                        datahaschanged = True
                        Return ok
                    End If
                    ' Puts the edited record into the shared list in place of the entry with the
                    ' same id. If no id matches, the list is left as it was.
                    Dim wkindx As Integer = 0
                    Dim wkingrec As Ingredient
                    For wkindx = 0 To Ingredient.ingredientlist.Count - 1
                        wkingrec = Ingredient.ingredientlist(wkindx)
                        If ingredientrec.ingredientid = wkingrec.ingredientid Then
                            Ingredient.ingredientlist(wkindx) = ingredientrec
                            Exit For
                        End If
                    Next
                    ClearIngredientDlgFields()
                    datahaschanged = False
                    ingmsg.Text = "Ingredient updated successfully."
                    ok = True
                End If
            End If
        End If
        Return ok
    End Function

    ''' <summary>
    ''' Update mode locks the picker, shows the rename box filled with the current name, and loads
    ''' the full record onto the screen.
    ''' </summary>
    Private Sub ChangeToUpdate()
        'Change enable and disable buttons for an ingredient change
        deleteingredient.IsEnabled = True
        updateingredient.IsEnabled = True
        addingredient.IsEnabled = False
        newingredientname.Visibility = System.Windows.Visibility.Visible
        newingredientlabel.Visibility = System.Windows.Visibility.Visible
        ipick.IsEnabled = False
        DisplayIngredient()
        newingredientname.Text = ingredientrec.ingredientname
    End Sub

    ''' <summary>
    ''' Returns False only when the user chose to save and the save failed. It returns True when
    ''' nothing changed, when the user declined, or when the save worked. The flag is cleared before
    ''' asking, so a second call does not prompt again; a failed save sets it again.
    ''' </summary>
    Private Function CheckDataHasChanged() As Boolean
        Dim ok As Boolean = False
        If datahaschanged = True Then
            datahaschanged = False
            If MsgBox("Ingredient was Changed. Do you want to save?", vbYesNo, "Data was changed") = vbYes Then
                ' insertorupdate False converts to 0, so an unsaved new ingredient is added and an
                ' existing one is updated.
                If insertorupdate = 0 Then
                    If AddNewIngredient() Then
                        Return True
                    End If
                    datahaschanged = True
                    Return ok
                Else
                    If ChangeIngredient() Then Return True
                    datahaschanged = True
                    Return ok
                End If
            End If
        End If
        Return True
    End Function

    Private Sub ClearIngredientDlgFields()
        ' Dropping the DataContext first stops the controls showing the old record before it is
        ' replaced.
        Grid1.DataContext = Nothing
        ingredientrec = New Ingredient
        ipick.Clear()
        newingredientname.Text = ""
        plural.Text = ""
        noningredient.IsChecked = False
        preferredbrand.Text = ""
        ' Checking this option, and unchecking noningredient, both fire handlers that set
        ' datahaschanged. For that reason the flag is cleared only at the end.
        menuselected.IsChecked = True
        ingredientrec.ingredientlocationlist = New ObservableCollection(Of IngredientLocation)
        locations.ItemsSource = Nothing
        'change enable and disable buttons for an ingredient change
        newingredientname.Visibility = System.Windows.Visibility.Hidden
        newingredientlabel.Visibility = System.Windows.Visibility.Hidden
        ipick.IsEnabled = True
        deleteingredient.IsEnabled = False
        updateingredient.IsEnabled = False
        addingredient.IsEnabled = False
        EnableFields(False)
        datahaschanged = False
        ipick.SetFocus()
    End Sub

    Private Sub DeleteLocation()
        ' With nothing selected, nothing is removed. The delete button stays off until
        ' locations_SelectionChanged turns it on again.
        If locations.SelectedIndex = -1 Then Exit Sub
        ingredientrec.ingredientlocationlist.RemoveAt(locations.SelectedIndex)
        locations.ItemsSource = Nothing
        locations.ItemsSource = ingredientrec.ingredientlocationlist
        dellocation.IsEnabled = False
        datahaschanged = True
    End Sub

    ''' <summary>
    ''' Shows ingredientrec on screen and reloads its locations from the database by id, so any
    ''' location edits not yet saved are replaced.
    ''' </summary>
    Private Function DisplayIngredient() As Boolean
        Dim ok As Boolean = False
        Grid1.DataContext = Nothing
        Grid1.DataContext = ingredientrec
        plural.Text = ingredientrec.plural
        Select Case ingredientrec.appearsinshoppinglist
            Case 0
                menuselected.IsChecked = True
            Case 1
                regular.IsChecked = True
            Case 2
                regularticked.IsChecked = True
            ' Any value other than 0, 1 or 2 is shown as manual.
            Case Else
                manual.IsChecked = True
        End Select

        ' Cleared after the options are set, because setting IsChecked fires
        ' shoppinglistoptions_Checked.
        datahaschanged = False
        ingredientrec.ReadIngredientLocations(ingredientrec.ingredientid)
        locations.ItemsSource = Nothing
        locations.ItemsSource = ingredientrec.ingredientlocationlist

        Return ok
    End Function
    ''' <summary>
    ''' Turns the editing controls on or off. The picker and the action buttons are handled
    ''' separately.
    ''' </summary>
    Public Sub EnableFields(ByVal enable As Boolean)
        shoplocations.IsEnabled = enable
        plural.IsEnabled = enable
        preferredbrand.IsEnabled = enable
        defaultquantity.IsEnabled = enable
        noningredient.IsEnabled = enable
        menuselected.IsEnabled = enable
        regular.IsEnabled = enable
        regularticked.IsEnabled = enable
        manual.IsEnabled = enable
    End Sub
    Public Sub PopulateStoreSectionList()
        Dim storeid As Integer

        ' A fresh collection, so sections from the previously selected store do not linger.
        sh.storesectionslist = New ObservableCollection(Of Shop.StoreSection)
        storeid = Shop.storelist(store.SelectedIndex).storeid
        If Not sh.ReadStoreSections(storeid, False) Then
            ' A read error is reported on the main window rather than in this dialog's ingmsg.
            GlobalData.mw.messages.Text = sh.stmsg
            Beep()
        Else
            section.ItemsSource = Nothing
            section.ItemsSource = sh.storesectionslist
            ' The first section is preselected, so a location added without choosing a section
            ' still records one.
            section.SelectedIndex = 0
        End If
    End Sub
    ''' <summary>
    ''' Example: a typed name that is not in the picker arrives with id -1. It gets a plural from
    ''' GlobalCode.GetPlural, an empty location list and id 0, and the Add button is enabled. A
    ''' known id instead goes to ChangeToUpdate.
    ''' </summary>
    Public Sub ProcessNewSelection(ByRef ird As DbCommon.IngredientRD)
        'proces an ingredient selected from the control
        'whether a new ingredient was selected or by pressing adding after selecting a new ingredient
        ingredientrec = ird.ingr.Clone
        If ird.ingr.ingredientid = -1 Then ' new ingredient 
            ingredientrec.plural = GlobalCode.GetPlural(ingredientrec.ingredientname)
            ingredientrec.ingredientlocationlist = New ObservableCollection(Of IngredientLocation)
            ingredientrec.ingredientid = 0
            Grid1.DataContext = Nothing
            Grid1.DataContext = ingredientrec
            ' Puts the caret at the end of the suggested plural, ready to append.
            plural.CaretIndex = plural.Text.Length
            insertorupdate = False ' insert
            addingredient.IsEnabled = True
        Else
            insertorupdate = True ' update
            ChangeToUpdate()
            datahaschanged = False
        End If

        ' An empty name keeps the editing fields locked.
        If ingredientrec.ingredientname = "" Then
            EnableFields(False)
        Else
            EnableFields(True)
        End If
        ' The rename box takes focus in update mode and the plural box in insert mode.
        If newingredientname.Visibility = System.Windows.Visibility.Visible Then
            newingredientname.Focus()
        Else
            plural.Focus()
        End If
    End Sub

    Private Sub addlocation_Click(sender As Object, e As RoutedEventArgs) Handles addlocation.Click
        AddNewLocation()
    End Sub

    Private Sub deleteingredient_Click(sender As Object, e As RoutedEventArgs) Handles deleteingredient.Click
        Dim ingcount As Integer
        Dim itemcount As Integer
        Dim itemmsg As String = ""
        Dim transmsg As String = ""
        Dim endmsg As String = ""
        Dim indx As Integer

        ' Recipe use blocks the delete. Shopping list items and import translations are counted,
        ' mentioned in the confirmation, and deleted before the ingredient. This call reports
        ' errors through mc.msg.
        ingcount = GlobalData.mc.GetIngredientRecipeCount(ingredientrec.ingredientid)
        If GlobalData.mc.msg <> "" Then
            ingmsg.Text = GlobalData.mc.msg
            Beep()
            Exit Sub
        End If
        'Check if the ingedtient is used in a recipe.
        If ingcount > 0 Then
            ingmsg.Text = ingcount.ToString & " recipes with this ingredient. Cannot delete."
            Beep()
            Exit Sub
        End If

        'check if the ingredient is used in a shopping list item.
        ingcount = sl.GetIngredientShoppingListCount(ingredientrec.ingredientid)
        ' A count of -1 signals a database error, with the text in dberrormsg.
        If ingcount = -1 Then
            ingmsg.Text = DbCommon.dberrormsg
            Beep()
            Exit Sub
        End If
        If ingcount > 0 Then
            itemmsg = "It is used in " & ingcount.ToString & " shopping list items.  "
            endmsg = "It will be deleted with the ingredient."
        End If
        itemcount = it.GetIngredientImportTranslationCount(ingredientrec.ingredientid)
        If itemcount = -1 Then
            ingmsg.Text = DbCommon.dberrormsg
            Beep()
            Exit Sub
        End If
        If itemcount > 0 Then
            transmsg = "It is used in " & itemcount.ToString & " ingredient translations.  "
            endmsg = "It will be deleted with the ingredient."
        End If
        ' Example: with 2 shopping list items and no translations the prompt reads "Delete name ?
        ' It is used in 2 shopping list items.  It will be deleted with the ingredient."
        If MsgBox("Delete " & ingredientrec.ingredientname & " ?  " & itemmsg & transmsg & endmsg, vbYesNo) _
            = vbNo Then
            ingmsg.Text = "Delete cancelled"
            Exit Sub
        End If

        'delete shopping list item
        If Not sl.DeleteIngredientShoppingListItem(ingredientrec.ingredientid) Then
            ingmsg.Text = DbCommon.dberrormsg
            Beep()
            Exit Sub
        End If
        'delete ingredient import translation
        If Not it.DeleteIngredientImportTranslation(ingredientrec.ingredientid) Then
            ingmsg.Text = DbCommon.dberrormsg
            Beep()
            Exit Sub
        End If
        'delete ingredient locations
        If Not ingredientrec.DeleteIngredientLocations Then
            ingmsg.Text = "Error deleting ingredient locations."
            Beep()
        End If
        'delete ingredient
        If Not ingredientrec.DeleteIngredientOnly() Then
            Me.ingmsg.Text = DbCommon.msg
            Beep()
            Exit Sub
        End If
        'success. Delete from master list
        indx = 0
        For Each ing In Ingredient.ingredientlist
            If ing.ingredientid = ingredientrec.ingredientid Then
                Ingredient.ingredientlist.RemoveAt(indx)
                Exit For
            End If
            indx += 1
        Next
        ClearIngredientDlgFields()
        ingmsg.Text = "Ingredient deleted succesfully."
    End Sub

    Private Sub dellocation_Click(sender As Object, e As RoutedEventArgs) Handles dellocation.Click
        DeleteLocation()
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        DbCommon.ShowHelp("ingredients")
    End Sub

    Private Sub ingredientbuttons_Clicked(sender As Object, e As RoutedEventArgs) Handles updateingredient.Click, addingredient.Click,
        cancelingredient.Click, clearingredient.Click
        ' Dispatches on the button's Name, so the control names must match these strings exactly.
        Dim btn As Button = CType(sender, Button)
        Dim btnname As String = btn.Name
        Select Case btnname
            Case "addingredient"
                AddNewIngredient()
            Case "updateingredient"
                ChangeIngredient()
            Case "clearingredient"
                ' Clear and cancel first offer to save. A failed save stops here and keeps the
                ' fields.
                If Not CheckDataHasChanged() Then Exit Sub
                ClearIngredientDlgFields()
            Case "cancelingredient"
                If Not CheckDataHasChanged() Then Exit Sub
                ClearIngredientDlgFields()
                ' newingredientrec is public; an id of -1 tells the opener that closing produced no
                ' new ingredient.
                newingredientrec = New Ingredient
                newingredientrec.ingredientid = -1
                DbCommon.ingdialogclosing = True
                Me.Close()
        End Select
    End Sub
    Public Sub IngredientSelected(ByVal Sender As [Object], ByVal e As RoutedPropertyChangedEventArgs(Of cyreTia.DbCommon.IngredientRD))
        ProcessNewSelection(e.NewValue)
    End Sub

    ''' <summary>
    ''' Double-clicking a section works like the add location button.
    ''' </summary>
    Private Sub section_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        AddNewLocation()
    End Sub

    ''' <summary>
    ''' Double-clicking a location works like the delete location button.
    ''' </summary>
    Private Sub locations_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        DeleteLocation()
    End Sub

    Private Sub locations_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles locations.SelectionChanged
        ' Fires even when the selection is cleared. DeleteLocation ignores an index of -1.
        dellocation.IsEnabled = True
    End Sub

    Private Sub noningredient_Checked(sender As Object, e As RoutedEventArgs) Handles noningredient.Checked
        ' A non-ingredient cannot use the menu-selected option, so a checked menuselected moves to
        ' manual (3).
        menuselected.Visibility = System.Windows.Visibility.Hidden
        menuselected.IsEnabled = False
        If menuselected.IsChecked = True Then manual.IsChecked = True
        datahaschanged = True
    End Sub

    Private Sub noningredient_Unchecked(sender As Object, e As RoutedEventArgs) Handles noningredient.Unchecked
        menuselected.IsEnabled = True
        ' Unchecking restores menuselected as the chosen option, so the next build stores 0.
        menuselected.IsChecked = True
        menuselected.Visibility = System.Windows.Visibility.Visible
        datahaschanged = True
    End Sub

    Private Sub shoppinglistoptions_Checked(sender As Object, e As RoutedEventArgs) Handles regular.Checked, regularticked.Checked,
        menuselected.Checked, manual.Checked
        datahaschanged = True
    End Sub

    Private Sub store_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles store.SelectionChanged
        ' A new store reloads its sections into the section list.
        PopulateStoreSectionList()
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' When the Close button has already asked, the flag is cleared, so closing does not prompt
        ' a second time. A failed save cancels the close, so the edits stay on screen.
        DbCommon.ingdialogclosing = True
        ' The flag is raised only around this check, so a successful add inside AddNewIngredient
        ' does not call Close again during the close.
        Dim saved As Boolean = CheckDataHasChanged()
        DbCommon.ingdialogclosing = False
        If Not saved Then
            e.Cancel = True
            Exit Sub
        End If
        ' ingredientrec is public, so after closing, its id reads -1 to the opener.
        ingredientrec.ingredientid = -1
        My.Settings.inposx = Me.Left
        My.Settings.inposy = Me.Top
        My.Settings.inwidth = Me.Width
        My.Settings.inheight = Me.Height
        My.Settings.Save()
        ' Window_GotKeyboardFocus sets this back to "ingredients" whenever the dialog regains
        ' focus.
        DbCommon.focusdlg = ""
    End Sub

    Private Sub Window_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        ' Saves the same position and size once more after the window has closed.
        My.Settings.inposx = Me.Left
        My.Settings.inposy = Me.Top
        My.Settings.inwidth = Me.Width
        My.Settings.inheight = Me.Height
        My.Settings.Save()
    End Sub

    Private Sub Window_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        ' When dialog gets keyboard focus set global focus dialog
        DbCommon.focusdlg = "ingredients"
    End Sub
    Private Sub Window_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Any key counts as an edit unless Control alone is held. For example, Ctrl+C does not
        ' count, while Shift+A, Tab, arrows and Ctrl+Shift combinations do.
        If System.Windows.Input.Keyboard.Modifiers <> ModifierKeys.Control Then
            datahaschanged = True
        End If

    End Sub
End Class
