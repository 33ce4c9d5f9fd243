' Maintains shop records in a WPF window: the user picks or types a store name, edits an ordered
' list of aisles and sections, and saves, copies or deletes the store through the Shop class,
' which does the database work and reports failures in stmsg. The shared Shop.storelist feeds the
' name combo box and is updated after each insert, update or delete, while sh holds the store
' being edited and its storesectionslist backs the section list box. Order in that list carries
' meaning: an aisle row owns the section rows after it up to the next aisle, and moves, aisle
' deletes and saves all follow that rule. Keystrokes, context-menu actions and moves set
' datahaschanged, which copy, cancel and clear check before offering a save; insertorupdate tells
' that save whether to insert or update.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports cyreTia

Partial Public Class MtnShop
    ''' <summary>
    ''' Set by any key press, context-menu action or move; cleared after a successful save or when
    ''' the user declines to save.
    ''' </summary>
    Private datahaschanged As Boolean = False
    ''' <summary>
    ''' False while sh is a store not yet in the database, so PromptForSave inserts; True once it
    ''' was loaded or added, so PromptForSave updates.
    ''' </summary>
    Private insertorupdate As Boolean

    ''' <summary>
    ''' The store under edit; open, clear and copy replace it, so handlers read it fresh rather than
    ''' keeping a reference.
    ''' </summary>
    Public sh As New Shop
    ''' <summary>
    ''' Running shopping sequence number assigned by UpdateAislesSections; it restarts at 1 for each
    ''' save.
    ''' </summary>
    Private shoppingseq As Integer
    ''' <summary>
    ''' While True, shsections_SelectionChanged returns at once, so selection changes caused by
    ''' rebinding, or by the remove and insert during a move, do not recompute cursectionidx or the
    ''' move buttons.
    ''' </summary>
    Private initsections As Boolean = False
    ''' <summary>
    ''' Index of the selected row, kept by the selection handler and read by the move and
    ''' aisle-search routines.
    ''' </summary>
    Private cursectionidx As Integer
    ''' <summary>
    ''' Number of rows that move with an aisle: the aisle plus the section rows directly after it,
    ''' e.g. 3 for an aisle followed by two sections.
    ''' </summary>
    Private notomove As Integer

    ''' <summary>
    ''' Restores the saved window position and size, binds the store-name combo to the shared store
    ''' list, and makes the window an owned tool window of the main window, kept out of the taskbar.
    ''' </summary>
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Left = My.Settings.stposx
        Me.Top = My.Settings.stposy
        Me.Width = My.Settings.stwidth
        Me.Height = My.Settings.stheight
        Grid1.Background.Opacity = GlobalData.bgimageopacity ' set background image opacity
        shmsg.Text = ""
        shname.ItemsSource = Shop.storelist

        Me.Owner = GlobalData.mw
        Me.ShowInTaskbar = False
        Me.WindowStyle = System.Windows.WindowStyle.ToolWindow
        shname.Focus()

    End Sub

    ''' <summary>
    ''' Runs when the list box's item containers change state; once they are generated, it queues
    ''' RefreshStateInList at Background priority, so focus moves only after the new rows exist.
    ''' </summary>
    Public Sub onStatusChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim dispDelegate As New Action(AddressOf RefreshStateInList)
        If shsections.ItemContainerGenerator.Status = Primitives.GeneratorStatus.ContainersGenerated Then
            Me.Dispatcher.BeginInvoke(Threading.DispatcherPriority.Background, dispDelegate)
        End If
    End Sub

#Region "List Box"

    ''' <summary>
    ''' Keeps cursectionidx and the up and down buttons in step with the selection: up is off on the
    ''' first row and down on the last.
    ''' </summary>
    Private Sub shsections_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles shsections.SelectionChanged
        If initsections Then Exit Sub
        cursectionidx = sender.SelectedIndex
        If cursectionidx = -1 Then
            sectionup.IsEnabled = False
            sectiondown.IsEnabled = False
            Exit Sub
        End If

        sectionup.IsEnabled = True
        sectiondown.IsEnabled = True
        If cursectionidx = 0 Then sectionup.IsEnabled = False
        If cursectionidx = sh.storesectionslist.Count - 1 Then
            sectiondown.IsEnabled = False
        End If

        ' An aisle moves as a whole block, so its size is counted first, because both searches
        ' read notomove; up is also disabled when FindPreviousAisle finds no aisle above.
        If sh.storesectionslist(cursectionidx).rectype = storerectype.isle Then
            CountSectionsInAisle()
            If FindNextAisle() = -1 Then
                sectiondown.IsEnabled = False
            End If
            If FindPreviousAisle() = -1 Then
                sectionup.IsEnabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Puts keyboard focus on the first focusable element inside the selected row's container, such
    ''' as its text box, so the user can type into the selected entry; it does nothing until
    ''' containers exist or when nothing is selected.
    ''' </summary>
    Sub RefreshStateInList()
        If shsections.ItemContainerGenerator.Status = Primitives.GeneratorStatus.ContainersGenerated Then
            Dim idx As Integer = shsections.SelectedIndex()
            If idx <> -1 Then
                Dim itemcontainer = shsections.ItemContainerGenerator
                ' ContainerFromIndex can yield Nothing for a row with no realized container, hence
                ' the check.
                Dim lbitem As ListBoxItem = itemcontainer.ContainerFromIndex(idx)
                If lbitem IsNot Nothing Then
                    Dim el As IInputElement
                    el = GlobalCode.FindFirstFocusableElement(lbitem)
                    Keyboard.Focus(el)
                End If
            End If
        End If
    End Sub
#End Region

#Region "Menu Selections and button controls"

    ''' <summary>
    ''' Closing the drop-down and leaving the combo box both try to open the store; once a store
    ''' name is set on sh, OpenShop ignores the later call.
    ''' </summary>
    Private Sub shname_DropDownClosed(sender As System.Object, e As System.EventArgs) Handles shname.DropDownClosed
        OpenShop()
    End Sub

    Private Sub shname_LostFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles shname.LostFocus
        OpenShop()
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked button's Name. Copy, cancel and clear first offer to save pending
    ''' changes and stop if that save fails; delete clears the form only on success.
    ''' </summary>
    Private Sub ShopButtons_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles shadd.Click, _
        shcancel.Click, shclear.Click, shcopy.Click, shdelete.Click, shupdate.Click
        Dim xs As String = (CType(sender, Button)).Name
        Select Case xs
            Case "shadd"
                If AddNewStore() Then

                End If
            Case "shupdate"
                If UpdateStore() Then

                End If
            Case "shdelete"
                ' The form is cleared only when the store was deleted.
                If DeleteSelectedShop() Then ClearAllFields()
            Case "shcopy"
                ' prompt to save data if changed by end user
                If datahaschanged Then
                    ' PromptForSave returns False only when the user chose to save and the save
                    ' failed, so the copy is skipped and the unsaved edits stay on screen.
                    If Not PromptForSave() Then Exit Sub
                End If
                CopySelectedShop()
            Case "shcancel"
                ' prompt to save data if changed by end user
                If datahaschanged Then
                    If Not PromptForSave() Then Exit Sub
                End If
                Me.Close()
            Case "shclear"
                ' prompt to save data if changed by end user
                If datahaschanged Then
                    If Not PromptForSave() Then Exit Sub
                End If
                ClearAllFields()
        End Select
    End Sub

    ''' <summary>
    ''' The button is disabled before the move; the selection change after the move enables it again
    ''' when the new position allows.
    ''' </summary>
    Private Sub sectionup_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles sectionup.Click
        sectionup.IsEnabled = False
        MoveSection(True)
    End Sub

    Private Sub sectiondown_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles sectiondown.Click
        sectiondown.IsEnabled = False
        MoveSection(False)
    End Sub

    ''' <summary>
    ''' Handles the section list's context-menu items by their Name. datahaschanged is set for every
    ''' choice, even when the chosen routine returns without changing anything.
    ''' </summary>
    Private Sub SectionContext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim xs As String = (CType(sender, MenuItem)).Name
        Select Case xs
            Case "addsectionbefore"
                shAddSectionBefore()
            Case "addsectionafter"
                shAddSectionAfter()
            Case "deletesection"
                shDeleteSection()
            Case "addislebefore"
                shAddAisleBefore()
            Case "addisleafter"
                shAddAisleAfter()
            Case "addisle"
                shAddAisle()
        End Select
        datahaschanged = True
    End Sub

    Private Sub help_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles help.Click
        cyreTia.DbCommon.ShowHelp("shops")
    End Sub

    ''' <summary>
    ''' Selects the row whose text box received focus, through the text box's parent's DataContext,
    ''' so the selection and the move buttons follow the field being edited.
    ''' </summary>
    Private Sub TextBox_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs)
        shsections.SelectedItem = sender.Parent.DataContext
    End Sub

#End Region

#Region "Menu context popup control"

    ''' <summary>
    ''' Shapes the context menu for the current state. With no section list the menu is suppressed;
    ''' with an empty list only addisle is shown, since a first aisle is the only meaningful entry;
    ''' otherwise every other item is shown, but the menu is cancelled when no row is selected,
    ''' because each of those items acts relative to the selection.
    ''' </summary>
    Private Sub shsections_ContextMenuOpening(sender As System.Object, e As System.Windows.Controls.ContextMenuEventArgs) Handles shsections.ContextMenuOpening
        If sh.storesectionslist Is Nothing Then
            e.Handled = True
            Exit Sub
        End If

        Dim x As Object
        Dim y As Object
        Dim idx As Integer

        ' set all popup options as collapsed
        For Each x In shsections.ContextMenu.Items
            x.Visibility = Visibility.Collapsed
        Next

        For Each y In shsections.ContextMenu.Items

            If sh.storesectionslist.Count = 0 Then
                ' make add store selection only option
                If y.name = "addisle" Then
                    y.Visibility = Visibility.Visible
                End If
            Else
                If Not (y.name = "addisle") Then
                    idx = shsections.SelectedIndex
                    If idx = -1 Then
                        e.Handled = True
                        Exit Sub
                    End If
                    y.Visibility = Visibility.Visible
                End If
            End If
        Next
    End Sub
#End Region

#Region "General Routines"

    ''' <summary>
    ''' Checks the store before it is written. It trims the name and rejects it when it is empty,
    ''' when another store with a different storeid already has it, or when two aisles or two
    ''' sections share a non-blank name. Each failure writes the reason to shmsg, beeps and returns
    ''' False.
    ''' </summary>
    Private Function VerifyStore() As Boolean
        Dim i As Integer
        Dim ii As Integer

        VerifyStore = False
        sh.storename = Trim(sh.storename)

        If sh.storename = "" Then
            shmsg.Text = "Invalid store name.  Save cancelled."
            Beep()
            Exit Function
        End If

        'check for duplicate store name
        For Each s As Shop In Shop.storelist
            ' The storeid test lets a store keep its own name on update. Unlike IsShopInList, this
            ' comparison does not lowercase either name.
            If s.storename = sh.storename And s.storeid <> sh.storeid Then
                shmsg.Text = "Duplicate store name.  Save cancelled."
                Beep()
                Exit Function
            End If
        Next

        ' check for duplicate isle name
        For i = 0 To sh.storesectionslist.Count - 2
            For ii = i + 1 To sh.storesectionslist.Count - 1
                If sh.storesectionslist(i).rectype = storerectype.isle And sh.storesectionslist(ii).rectype = storerectype.isle Then
                    If sh.storesectionslist(i).storeislename = sh.storesectionslist(ii).storeislename Then
                        If sh.storesectionslist(i).storeislename <> "" Then
                            shmsg.Text = "Duplicate isle name " & sh.storesectionslist(ii).storeislename & ".  Save cancelled."
                            Beep()
                            Exit Function
                        End If
                    End If
                End If
            Next
        Next i

        ' check for duplicate section name
        For i = 0 To sh.storesectionslist.Count - 2
            For ii = i + 1 To sh.storesectionslist.Count - 1
                If sh.storesectionslist(i).rectype = storerectype.section And sh.storesectionslist(ii).rectype = storerectype.section Then
                    If sh.storesectionslist(i).sectionname = sh.storesectionslist(ii).sectionname Then
                        If sh.storesectionslist(i).sectionname <> "" Then
                            shmsg.Text = "Duplicate section name " & sh.storesectionslist(ii).sectionname & ".  Save cancelled."
                            Beep()
                            Exit Function
                        End If
                    End If
                End If
            Next
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Asks whether to save pending changes. Yes saves through AddNewStore or UpdateStore, chosen
    ''' by insertorupdate, and returns False if that save fails; No discards the changes by clearing
    ''' datahaschanged. True means the caller may go on.
    ''' </summary>
    Private Function PromptForSave() As Boolean
        Dim msgrslt As MsgBoxResult
        Dim rslt As Boolean
        PromptForSave = False

        msgrslt = MsgBox("You have unsaved data. Do you want to save?", MsgBoxStyle.YesNo, "Data was changed")
        If msgrslt = MsgBoxResult.Yes Then
            rslt = insertorupdate
            ' insertorupdate is a Boolean, so comparing it with 0 is True exactly when it is
            ' False, that is, for a store not yet inserted.
            If rslt = 0 Then ' add new store
                If AddNewStore() = False Then Return PromptForSave
            Else ' update store
                If UpdateStore() = False Then Return PromptForSave
            End If
        Else
            datahaschanged = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Resets the window to the no-store state: a fresh Shop, empty combo text and list, and the
    ''' name combo enabled as the only way forward, ready for OpenShop.
    ''' </summary>
    Private Sub ClearAllFields()
        sh = New Shop
        With Me
            shname.SelectedItem = ""
            shname.Text = ""
            shnewname.Text = ""
            ' ItemsSource is released before Items.Clear, since WPF throws when the Items
            ' collection is changed while ItemsSource is in use.
            shsections.ItemsSource = Nothing
            shsections.Items.Clear()
            shname.IsEnabled = True
            shind.IsChecked = False
            shnewname.Visibility = System.Windows.Visibility.Hidden
            shnnlabel.Visibility = System.Windows.Visibility.Hidden
            shupdate.IsEnabled = False
            shdelete.IsEnabled = False
            shcopy.IsEnabled = False
            shadd.IsEnabled = False
            shname.Focus()
        End With
    End Sub

    ''' <summary>
    ''' Deletes the aisle at idx together with the sections after it up to the next aisle, both in
    ''' the database and in the list. It refuses without deleting when any of those sections gives a
    ''' nonzero result from CanSectionDelete, and returns True only when the aisle itself was
    ''' deleted.
    ''' </summary>
    Private Function DeleteStoreAisle(idx As Integer) As Boolean
        Dim aislename As String
        Dim ts As Shop.StoreSection
        Dim secidx As Integer
        Dim cnt As Integer = 0
        Dim i As Integer
        DeleteStoreAisle = False

        ' first see if any sections defined have ingredients
        For secidx = idx + 1 To sh.storesectionslist.Count - 1
            If sh.storesectionslist(secidx).rectype <> storerectype.isle Then
                ' The Integer result is used as a condition, so any nonzero value blocks the
                ' delete: the -1 error result as well as a positive ingredient count.
                If sh.CanSectionDelete(sh.storesectionslist(secidx).storesectionid) Then
                    shmsg.Text = "Aisle has sections with ingredients.  Cannot be deleted."
                    Beep()
                    Exit Function
                End If
            Else
                Exit For
            End If
            ' cnt ends as the number of section rows in the aisle, e.g. 2 for an aisle followed by
            ' two sections before the next aisle.
            cnt += 1
        Next

        ' now, delete all the sections, shift locations to first section in aisle
        For i = 1 To cnt
            ' Each removal shifts the next section into idx + 1, so the same index is read cnt
            ' times.
            ts = sh.storesectionslist.Item(idx + 1)
            If sh.DeleteStoreSection(ts.storesectionid) = False Then
                shmsg.Text = sh.stmsg
                Beep()
                Exit Function
            Else
                sh.storesectionslist.Remove(ts)
            End If
        Next

        ' delete aisle 
        If sh.DeleteStoreAisle(sh.storesectionslist.Item(idx).storeisleid) = False Then
            shmsg.Text = sh.stmsg
            Beep()
        Else
            aislename = sh.storesectionslist.Item(idx).storeislename
            sh.storesectionslist.Remove(sh.storesectionslist.Item(idx))
            shmsg.Text = "Aisle " & aislename & " and it's sections removed."
            DeleteStoreAisle = True
        End If
    End Function

    ''' <summary>
    ''' Deletes the selected row right after one confirmation. An aisle goes through
    ''' DeleteStoreAisle. A section is refused on a read error (-1) or while ingredients still point
    ''' to it; otherwise it is deleted from the database and then from the list.
    ''' </summary>
    Public Sub shDeleteSection()
        Dim section As Shop.StoreSection
        Dim idx As Integer
        Dim cnt As Integer

        section = shsections.SelectedItem
        idx = shsections.SelectedIndex
        If (MsgBox("Warning: Deletions are done immediately and cannot be reversed.  Deletion of an isle deletes all it's sections as well.  Do you want to continue?",  _
                            MsgBoxStyle.YesNo)) = MsgBoxResult.No Then
            shmsg.Text = "Delete cancelled"
            Exit Sub
        End If

        If section.rectype = storerectype.isle Then  ' delete aisle with confirmation
            DeleteStoreAisle(idx)
        Else
            ' verify that section no longer has ingredients
            cnt = sh.CanSectionDelete(section.storesectionid)
            If cnt = -1 Then  ' error occurred reading the data
                shmsg.Text = sh.stmsg
                Beep()
                Exit Sub
            ElseIf cnt > 0 Then
                shmsg.Text = "Section has " & cnt.ToString & " ingredients.  Cannot be deleted."
                Beep()
                Exit Sub
            End If

            'delete the section
            If sh.DeleteStoreSection(section.storesectionid) = False Then
                shmsg.Text = sh.stmsg
                Beep()
            Else
                sh.storesectionslist.Remove(section)
                ' Reselects the same index so the row that followed becomes selected: deleting
                ' index 2 of 5 rows leaves 4 rows and selects the new index 2. When the removed
                ' row was one of the last two, no index is set.
                If idx < sh.storesectionslist.Count - 1 Then
                    shsections.SelectedIndex = idx
                End If
                shmsg.Text = "Section " & section.sectionname & " removed successfully."
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads sh's sections for sh.storeid into a new collection and binds the list box to it; on
    ''' a read failure the message is shown and the list box keeps its previous binding.
    ''' </summary>
    Public Sub PopulateStoreSectionList()
        Dim shopid As Integer

        ' populate sections box by shopid
        sh.storesectionslist = New System.Collections.ObjectModel.ObservableCollection(Of Shop.StoreSection)
        shopid = sh.storeid

        If sh.ReadStoreSections(shopid, True) = False Then
            shmsg.Text = sh.stmsg
            Beep()
            Exit Sub
        End If

        shsections.Items.Clear()
        shsections.ItemsSource = Nothing
        shsections.ItemsSource = sh.storesectionslist

    End Sub

    ''' <summary>
    ''' Shows a loaded store. It fills the rename box, ticks the home-store box when storeid matches
    ''' the saved home store, locks the name combo, enables update, delete and copy, loads the
    ''' sections and selects the first row. It sets insertorupdate, so a later save updates rather
    ''' than inserts.
    ''' </summary>
    Public Sub LoadShopData()
        shnewname.Text = sh.storename

        If sh.storeid = My.Settings.homestoreid Then
            shind.IsChecked = True
        Else
            shind.IsChecked = False
        End If
        shname.IsEnabled = False
        shnewname.Visibility = System.Windows.Visibility.Visible
        shnnlabel.Visibility = System.Windows.Visibility.Visible
        shupdate.IsEnabled = True
        shdelete.IsEnabled = True
        shcopy.IsEnabled = True

        PopulateStoreSectionList()
        shmsg.Text = ""
        ' Selection handling is turned back on before SelectedIndex is set, so the handler runs
        ' for the first row.
        initsections = False
        shsections.SelectedIndex = 0
        shsections.Focus()
        insertorupdate = True

    End Sub

    ''' <summary>
    ''' Returns the index of the first store whose name matches mname, ignoring case and spaces
    ''' around mname, or -1, the preset return value, when the loop finds no match.
    ''' </summary>
    Public Function IsShopInList(ByVal mname As String) As Integer
        Dim i As Integer
        IsShopInList = -1

        For i = 0 To Shop.storelist.Count - 1
            If mname.Trim.ToLower = Shop.storelist.Item(i).storename.ToLower Then
                Return i
            End If
        Next
    End Function

    ''' <summary>
    ''' Opens the store named in the combo box, returning at once when the box is blank or a store
    ''' is already open. An unknown name starts a new, unsaved store with an empty section list and
    ''' the add button enabled; a known name loads that store from the shared list.
    ''' </summary>
    Private Sub OpenShop()
        Dim i As Integer
        Dim shopname As String

        ' try to populate
        shopname = Trim(shname.Text)

        If shopname = "" Or Not sh.storename Is Nothing Then
            Exit Sub
        End If

        ' Suppresses selection handling while the list is rebound.
        initsections = True
        i = IsShopInList(shopname)

        If i = -1 Then  ' new store
            shadd.IsEnabled = True
            sh = New Shop
            sh.storename = shname.Text
            sh.storesectionslist = New System.Collections.ObjectModel.ObservableCollection(Of Shop.StoreSection)
            shsections.ItemsSource = Nothing
            shsections.ItemsSource = sh.storesectionslist
            shsections.Focus()
            insertorupdate = False
            shmsg.Text = ""
            initsections = False
            shsections.SelectedIndex = 0
            shsections.Focus()
        Else
            ' load store data
            sh = Shop.storelist.Item(i)
            Call LoadShopData()
            sh = sh.Clone

            ' update shop list with fresh data
            shsections.ItemsSource = Nothing
            shsections.ItemsSource = sh.storesectionslist
        End If

    End Sub

#End Region

#Region "database updates"

    ''' <summary>
    ''' Saves an existing store. It takes the name from the rename box, validates it, updates the
    ''' store row and then every aisle and section, replaces the matching storelist entry with sh,
    ''' records the home store when ticked and rebinds the name combo. It returns False at the first
    ''' failure.
    ''' </summary>
    Public Function UpdateStore() As Boolean
        Dim i As Integer
        Dim idx As Integer
        UpdateStore = False

        sh.storename = shnewname.Text

        'verify data
        If Not VerifyStore() Then Exit Function

        ' update store record
        If Not sh.UpdateStoreDb Then
            shmsg.Text = sh.stmsg
            Beep()
            Exit Function
        End If

        ' update item shopping list data in database
        If Not UpdateAislesSections() Then Exit Function

        ' update store data in list
        Dim patss As Shop
        i = 0
        ' Finds the entry by storeid and overwrites it with sh; Exit For right after the
        ' assignment ends the For Each before the changed collection is enumerated again.
        For Each patss In Shop.storelist
            If patss.storeid = sh.storeid Then
                Shop.storelist.Item(i) = sh
                Exit For
            End If
            i += 1
        Next

        ' Only a ticked box writes the setting; unticking leaves the saved home store unchanged.
        If shind.IsChecked Then My.Settings.homestoreid = sh.storeid
        shmsg.Text = "Store updated successfully"
        datahaschanged = False

        shname.Text = sh.storename
        shnewname.Text = sh.storename

        ' reset list with changed entry
        shname.ItemsSource = Nothing
        shname.ItemsSource = Shop.storelist
        idx = IsShopInList(sh.storename)
        shname.SelectedIndex = idx

        Return True
    End Function

    ''' <summary>
    ''' Inserts sh as a new store. It validates, inserts the store row with the home-store flag,
    ''' reads back the new storeid, adds sh to the shared list and marks it as saved, then writes
    ''' all aisles and sections and rebinds the name combo. The new id is fetched before sh joins
    ''' storelist and before its rows are written.
    ''' </summary>
    Private Function AddNewStore() As Boolean
        Dim noofrecords As Integer
        Dim newindore As Boolean
        AddNewStore = False

        ' verify data
        If Not VerifyStore() Then Exit Function

        If shind.IsChecked Then
            newindore = True
        Else
            newindore = False
        End If

        ' insert new store record
        noofrecords = sh.InsertStoreDb(newindore)

        ' InsertStoreDb signals a database error with -1; any other value counts as success.
        If noofrecords = -1 Then ' database error
            shmsg.Text = sh.stmsg
            Beep()
            Exit Function
        Else
            'get new store id
            If Not sh.GetStoreId() Then
                shmsg.Text = "Error while saving store"
                Beep()
                Exit Function
            End If

            ' save store to collection
            Shop.storelist.Add(sh)
            If newindore Then My.Settings.homestoreid = sh.storeid
            ' The store is now saved, so the next save of it takes the update path.
            insertorupdate = True
            shnewname.Text = sh.storename

            ' update shop list data in database
            If Not UpdateAislesSections() Then Exit Function

            shadd.IsEnabled = False
            shupdate.IsEnabled = True
            shdelete.IsEnabled = True
            shmsg.Text = "New store added successfully"

            ' update drop down list with newly added store
            shname.ItemsSource = Nothing
            shname.ItemsSource = Shop.storelist
            Dim idx As Integer = IsShopInList(sh.storename)
            shname.SelectedIndex = idx
            datahaschanged = False

            ' return success
            AddNewStore = True
        End If
    End Function

    ''' <summary>
    ''' Writes each row of the section list in display order, numbering rows through shoppingseq. A
    ''' named aisle is inserted when its storeisleid is 0, with its new id read back, and updated
    ''' otherwise. A named section is linked to the last aisle written and is inserted or updated by
    ''' storesectionid in the same way. Rows with blank names are not written.
    ''' </summary>
    Private Function UpdateAislesSections() As Boolean
        shoppingseq = 1
        ' Sections before the first named aisle receive -1 as their aisle id.
        Dim storeisleid As Integer = -1
        UpdateAislesSections = False
        For Each sect As Shop.StoreSection In sh.storesectionslist
            sh.storesectionrec = sect
            ' update item shopping list data in database
            sh.storesectionrec.shoppingsequence = shoppingseq
            If sh.storesectionrec.rectype = storerectype.isle Then
                If sh.storesectionrec.storeislename <> "" Then
                    If sh.storesectionrec.storeisleid = 0 Then
                        ' insert new isle
                        If sh.InsertStoreAisle = False Then
                            shmsg.Text = sh.stmsg
                            Beep()
                            Exit Function
                        End If
                        ' get new store isle id
                        If Not sh.GetStoreAisleId() Then
                            shmsg.Text = "Error while inserting store isle"
                            Beep()
                            Exit Function
                        End If
                    Else
                        ' update isle
                        If sh.UpdateStoreAisle = False Then
                            shmsg.Text = sh.stmsg
                            Beep()
                            Exit Function
                        End If
                    End If
                    ' store isle id for later insert section
                    storeisleid = sh.storesectionrec.storeisleid
                    shoppingseq += 1
                End If

            Else  ' section
                If sh.storesectionrec.sectionname <> "" Then
                    ' set current isle id
                    sh.storesectionrec.storeisleid = storeisleid
                    If sh.storesectionrec.storesectionid = 0 Then
                        ' insert new section
                        If sh.InsertStoreSection = False Then
                            shmsg.Text = sh.stmsg
                            Beep()
                            Exit Function
                        End If

                        'get new store section id
                        If Not sh.GetStoreSectionId() Then
                            shmsg.Text = "Error while inserting new section"
                            Beep()
                            Exit Function
                        End If
                    Else
                        If sh.UpdateStoreSection = False Then
                            shmsg.Text = sh.stmsg
                            Beep()
                            Exit Function
                        End If
                    End If
                End If
                shoppingseq += 1
            End If
        Next

        Return True

    End Function

#End Region

#Region "File choices"


    ''' <summary>
    ''' Copies the open store as a new store from two clones. One becomes sh, renamed "Copy of ..."
    ''' with every aisle and section id zeroed so AddNewStore inserts them all; the other keeps the
    ''' original ids. After the insert, each section's ingredient locations are read by its old id
    ''' and inserted under the new section id for the new store.
    ''' </summary>
    Private Sub CopySelectedShop()
        Dim tss As New Shop.StoreSection
        Dim ts As New Shop.StoreSection
        Dim tsh As Shop
        Dim shschk As Shop
        Dim i As Integer
        Dim newsecid As Integer
        Dim oldsecid As Integer

        ' make a copy of data
        tsh = sh.Clone
        shschk = sh.Clone

        ' change data for duplicate record
        sh = tsh
        sh.storename = "Copy of " & sh.storename
        For Each section As Shop.StoreSection In sh.storesectionslist
            section.storeisleid = 0
            section.storesectionid = 0
        Next


        ' insert new record. A copy that is not saved gives way to the store it was copied from.
        If Not AddNewStore() Then
            sh = shschk
            shsections.ItemsSource = sh.storesectionslist
            Exit Sub
        End If
        ' The list shows the copy, so its edits and moves are what a later save writes.
        shsections.ItemsSource = sh.storesectionslist

        'now select locations and insert each into the new record
        ' must get location for each new section
        Dim si As Shop.StoreSection.StoreSectionIngredient
        Dim nsi As Shop.StoreSection.StoreSectionIngredient

        ' Old and new sections are paired by position. This holds because both clones came from
        ' the same list, and it needs shschk's rows to keep their ids after the copy's ids were
        ' zeroed.
        For i = 0 To shschk.storesectionslist.Count - 1
            'process sections only
            If shschk.storesectionslist(i).rectype = storerectype.section Then
                oldsecid = shschk.storesectionslist(i).storesectionid
                newsecid = sh.storesectionslist(i).storesectionid
                ' tss and ts are reused for every section: tss gets only the old section id for
                ' the read, and ts gets a fresh ingredient list before each insert.
                tss.storesectionid = oldsecid

                tss.ReadSelectedIngredientLocations()
                If tss.sectioningredientlist.Count > 0 Then
                    ts.sectioningredientlist = New System.Collections.ObjectModel.ObservableCollection(Of Shop.StoreSection.StoreSectionIngredient)
                    ' copy ingredients obtained into inserted section id
                    For Each si In tss.sectioningredientlist
                        nsi = New Shop.StoreSection.StoreSectionIngredient
                        nsi.ingredientid = si.ingredientid
                        nsi.storesectionid = newsecid
                        ts.sectioningredientlist.Add(nsi)
                    Next

                    If ts.InsertNewLocations(sh.storeid) = False Then
                        shmsg.Text = "Error inserting new isle ingredient locations."
                        Beep()
                        Exit Sub
                    End If
                End If
            End If
        Next

        shname.Text = sh.storename
        shnewname.Text = sh.storename
        shmsg.Text = "Store successfully copied. Please rename copied store."

    End Sub

    ''' <summary>
    ''' Deletes the open store after confirmation and refuses the last remaining store. When
    ''' ingredients still sit in its sections, the user must agree to remove those locations first;
    ''' otherwise a plain confirmation is asked. Then each aisle with its sections is deleted, the
    ''' store row is deleted and its entry is removed from the shared list.
    ''' </summary>
    Public Function DeleteSelectedShop() As Boolean
        Dim i As Integer = 0
        Dim msgtxt As String
        DeleteSelectedShop = False

        ' prompt for delete and delete record?
        ' first verify if more than one store in database
        If Shop.storelist.Count < 2 Then
            shmsg.Text = "Last store cannot be deleted."
            Beep()
            Exit Function
        End If

        ' ensure store doesn't have any more ingredients
        Dim cnt As Integer = sh.GetIngredientCount
        If cnt = -1 Then  ' db error
            shmsg.Text = sh.stmsg
            Beep()
            Exit Function
        ElseIf cnt > 0 Then
            If cnt = 1 Then
                msgtxt = "One ingredient is in an section for this shop." & vbCrLf & vbCrLf & "Do you want to delete the ingredient location?"
            Else
                msgtxt = cnt.ToString & " ingredients are in sections for this shop." & vbCrLf & vbCrLf _
                      & "Do you want to delete all the ingredient locations?"
            End If
            If MsgBox(msgtxt, MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                shmsg.Text = "Delete cancelled"
                Exit Function
            Else ' delete section ingredient locations
                If Not sh.DeleteStoreIngredientLocations() Then
                    shmsg.Text = sh.stmsg
                    Beep()
                    Exit Function
                End If
            End If
        Else
            If MsgBox("Delete " & sh.storename & " ?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                shmsg.Text = "Delete cancelled"
                Exit Function
            End If
        End If

        ' confirm delete
        'delete aisles and sections
        For i = sh.storesectionslist.Count - 1 To 0 Step -1
            If sh.storesectionslist(i).rectype = storerectype.isle Then ' delete aisle
                If Not DeleteStoreAisle(i) Then
                    shmsg.Text = sh.stmsg
                    Beep()
                    Exit Function
                End If
            End If
        Next

        ' delete the store itself
        If sh.DeleteStore = False Then
            shmsg.Text = sh.stmsg
            Beep()
        Else
            ' remove store record from list

            i = 0
            ' Exit For follows the removal at once, so the For Each does not continue over the
            ' changed collection.
            For Each x As Shop In Shop.storelist
                If x.storeid = sh.storeid Then
                    Shop.storelist.Remove(Shop.storelist.Item(i))
                    Exit For
                End If
                i += 1
            Next

            ' reset list with changed entry
            shname.ItemsSource = Nothing
            shname.ItemsSource = Shop.storelist
            shmsg.Text = "Store successfully deleted"
            DeleteSelectedShop = True
        End If

    End Function

    ''' <summary>
    ''' Appends one aisle named New Aisle; the context menu offers this only when the list is empty.
    ''' The list is rebound and the first row selected.
    ''' </summary>
    Public Sub shAddAisle()
        sh.storesectionrec = New Shop.StoreSection
        sh.storesectionrec.rectype = storerectype.isle
        sh.storesectionrec.storeislename = "New Aisle"
        sh.storesectionslist.Add(sh.storesectionrec)

        ' update section list with changed entry
        shsections.ItemsSource = Nothing
        shsections.ItemsSource = sh.storesectionslist
        shsections.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Inserts a new section at the selected index, pushing the selected row down, and selects the
    ''' new row; nothing happens when no row is selected.
    ''' </summary>
    Public Sub shAddSectionBefore()
        Dim section As New Shop.StoreSection
        Dim idx As Integer

        section.sectionname = "New Section"
        section.rectype = storerectype.section

        ' get selection in list.  insert item before selected record
        idx = shsections.SelectedIndex
        ' cannot add isle before if first isle in list
        If idx < 0 Then Exit Sub
        sh.storesectionslist.Insert(idx, section)

        shsections.SelectedIndex = idx

    End Sub

    ''' <summary>
    ''' Inserts a new section after the selected row and selects it. With the last row selected, idx
    ''' + 1 equals Count, and Insert appends.
    ''' </summary>
    Public Sub shAddSectionAfter()
        Dim section As New Shop.StoreSection
        Dim idx As Integer
        section.sectionname = "New Section"
        section.rectype = storerectype.section

        ' get selection in list.  insert item before selected record
        idx = shsections.SelectedIndex
        If idx = sh.storesectionslist.Count Then Exit Sub ' cannot add after last item selection
        If idx < 0 Then Exit Sub
        sh.storesectionslist.Insert(idx + 1, section)
        shsections.SelectedIndex = idx + 1

    End Sub

    ''' <summary>
    ''' Inserts an aisle named New Aisle at the selected index; the selected row and any sections
    ''' after it up to the next aisle now belong to the new aisle.
    ''' </summary>
    Public Sub shAddAisleBefore()
        Dim section As New Shop.StoreSection
        Dim idx As Integer
        section.storeislename = "New Aisle"
        section.rectype = storerectype.isle

        ' get selection in list.  insert item before selected record
        idx = shsections.SelectedIndex
        ' cannot add isle before if first isle in list
        If idx < 0 Then Exit Sub
        sh.storesectionslist.Insert(idx, section)

        shsections.SelectedIndex = idx

    End Sub

    ''' <summary>
    ''' Inserts an aisle after the selected row. Sections below that row now belong to the new
    ''' aisle: inserting after aisle A in [A, s] gives [A, New Aisle, s].
    ''' </summary>
    Public Sub shAddAisleAfter()
        Dim section As New Shop.StoreSection
        Dim idx As Integer
        section.storeislename = "New Aisle"
        section.rectype = storerectype.isle

        ' get selection in list.  insert item before selected record
        idx = shsections.SelectedIndex
        If idx = sh.storesectionslist.Count Then Exit Sub ' cannot add after last item selection
        If idx < 0 Then Exit Sub
        sh.storesectionslist.Insert(idx + 1, section)
        shsections.SelectedIndex = idx + 1

    End Sub

#End Region

#Region "Move Aisle and section routines"

    ''' <summary>
    ''' Sets notomove to the size of the block at cursectionidx: 1 for the row itself plus each
    ''' section row directly after it, stopping at the next aisle or the end. [A, s, s, B] with A
    ''' selected gives 3.
    ''' </summary>
    Private Sub CountSectionsInAisle()
        Dim i As Integer
        notomove = 1
        For i = cursectionidx + 1 To sh.storesectionslist.Count - 1
            If sh.storesectionslist(i).rectype <> storerectype.section Then Exit For
            notomove += 1
        Next
    End Sub

    ''' <summary>
    ''' Searches from cursectionidx + notomove + 1, past the selected block and the row right after
    ''' it, and returns the first aisle found, or the list count when there is none. [A, s, B, t, C]
    ''' with A selected (notomove 2) starts at 3 and returns 4.
    ''' </summary>
    Private Function FindNextAisle() As Integer
        Dim idx As Integer = -1

        ' loop from current to end of list finding next isle
        For idx = cursectionidx + notomove + 1 To sh.storesectionslist.Count - 1
            If sh.storesectionslist(idx).rectype = storerectype.isle Then
                Return idx
            End If
        Next
        Return sh.storesectionslist.Count
    End Function

    ''' <summary>
    ''' Returns the index of the nearest aisle above cursectionidx, or -1 when there is none.
    ''' </summary>
    Private Function FindPreviousAisle() As Integer
        Dim idx As Integer = -1

        ' loop from current to start of list finding previous isle
        For idx = cursectionidx - 1 To 0 Step -1
            If sh.storesectionslist(idx).rectype = storerectype.isle Then
                Return idx
            End If
        Next
        Return -1
    End Function
#End Region

#Region "Move Aisle and sections"

    ''' <summary>
    ''' Moves the selected row one step. An aisle moves with its whole block through MoveAisle. A
    ''' section is removed and reinserted one place up or down, so index 3 moved down lands at 4,
    ''' swapping with the row that was there. Selection handling is turned back on before the new
    ''' index is selected, so the handler recomputes the buttons.
    ''' </summary>
    Private Sub MoveSection(up As Boolean)
        initsections = True
        Dim ts As Shop.StoreSection
        ts = sh.storesectionslist.Item(cursectionidx)

        If sh.storesectionslist(cursectionidx).rectype = storerectype.isle Then
            MoveAisle(up)
        Else
            sh.storesectionslist.RemoveAt(cursectionidx)
            If up = True Then
                cursectionidx -= 1
            Else
                cursectionidx += 1
            End If
            sh.storesectionslist.Insert(cursectionidx, ts)
            initsections = False
            shsections.SelectedIndex = cursectionidx
        End If

        datahaschanged = True
    End Sub

    ''' <summary>
    ''' Moves the selected aisle's block of notomove rows, as counted by CountSectionsInAisle, above
    ''' the previous aisle or below the next aisle's block.
    ''' </summary>
    Private Sub MoveAisle(up As Boolean)
        Dim ts As Shop.StoreSection
        Dim i As Integer
        Dim newindex As Integer
        Dim shoveindex As Integer

        shoveindex = cursectionidx
        ' Up: each block row is taken from shoveindex and inserted at newindex, both advancing,
        ' which keeps the block's order. [B, t, A, s] with A at 2 and the previous aisle at 0
        ' becomes [A, B, t, s], then [A, s, B, t], and selects 2 - 2 = 0.
        If up Then
            newindex = FindPreviousAisle()
            For i = 1 To notomove
                ts = sh.storesectionslist.Item(shoveindex)
                sh.storesectionslist.RemoveAt(shoveindex)
                sh.storesectionslist.Insert(newindex, ts)
                shoveindex += 1
                newindex += 1
            Next
            initsections = False
            shsections.SelectedIndex = newindex - notomove
        Else
            ' Down: the target is one before FindNextAisle's result. The block's first row is
            ' removed and inserted there notomove times, which keeps the order because each
            ' removal shifts the rows after it left. [A, s, B, t, C] with A selected gives
            ' newindex 3, ends as [B, t, A, s, C] and selects 3 - 2 + 1 = 2.
            newindex = FindNextAisle() - 1
            For i = 1 To notomove
                ts = sh.storesectionslist.Item(shoveindex)
                sh.storesectionslist.RemoveAt(shoveindex)
                sh.storesectionslist.Insert(newindex, ts)
            Next
            initsections = False
            shsections.SelectedIndex = newindex - notomove + 1
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Stores the window position and size for the constructor to restore next time.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        My.Settings.stposx = Me.Left
        My.Settings.stposy = Me.Top
        My.Settings.stwidth = Me.Width
        My.Settings.stheight = Me.Height
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Any key press in the window counts as an edit, navigation keys included.
    ''' </summary>
    Private Sub Window_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        datahaschanged = True
    End Sub

    ''' <summary>
    ''' Subscribes to container-generation changes once the window has loaded; onStatusChanged then
    ''' moves focus into the selected row after each regeneration.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        AddHandler shsections.ItemContainerGenerator.StatusChanged, AddressOf onStatusChanged
    End Sub

End Class
