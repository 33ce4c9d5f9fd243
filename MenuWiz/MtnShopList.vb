' Keeps the shopping-list maintenance screen of the main window (GlobalData.mw) in step with the
' one ShoppingList being edited, held in shl. A list is opened empty by DisplayNewShopList or
' copied from a saved entry by ReadSelectedSList, and both set insertorupdate so that
' SaveShoppingList later chooses InsertShoppingList or UpdateShoppingList. Items come in batches
' from regulars, a menu, a manual entry or a store change: each caller fills
' shl.newshoppingitemslist, and MergeShoppingLists then regroups the grid by section and sets
' datahaschanged. CloseShoppingList checks that flag before clearing the screen.
Imports cyreTia
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Imports System.Data
Imports System.Windows.Data
Imports System.Windows.Controls


Public Class MtnShopList
    ''' <summary>
    ''' Grouped view over shl.shoppingitemslist that the item grid shows; MergeShoppingLists
    ''' rebuilds it after every change to the items.
    ''' </summary>
    Dim collection As ListCollectionView

    Public maningid As Integer
    ''' <summary>
    ''' False while the list has never been saved, so the next save inserts it; True after a save or
    ''' when an existing list was opened, so the next save updates it.
    ''' </summary>
    Dim insertorupdate As Boolean
    ''' <summary>
    ''' The list being edited, also the DataContext of the maintenance panel; each Display/Read call
    ''' replaces it with a new object.
    ''' </summary>
    Public shl As ShoppingList

    ''' <summary>
    ''' Resets the panel and shows again the add-regulars and get-menu buttons that ReadShopList and
    ''' ReadSelectedSList collapse, so a fresh list can use each item source again.
    ''' </summary>
    Public Function ClearAllFields() As Boolean
        shl.shoppingitemslist = Nothing
        GlobalData.mw.slitemgrid.ItemsSource = Nothing
        GlobalData.mw.slmanualqty.Text = ""
        GlobalData.mw.slmenusource.Text = ""
        GlobalData.mw.slmanualbrand.Text = ""
        GlobalData.mw.sladdregulars.Visibility = System.Windows.Visibility.Visible
        GlobalData.mw.sladdlabel.Visibility = System.Windows.Visibility.Visible
        GlobalData.mw.slgetmenu.Visibility = System.Windows.Visibility.Visible
        Return True
    End Function

    ''' <summary>
    ''' Returns False and leaves the panel open when the user cancels or the save fails; otherwise
    ''' closes the panel and returns True.
    ''' </summary>
    Public Function CloseShoppingList() As Boolean
        Dim rc As Boolean = False
        mw.messages.Text = ""
        If datahaschanged = True Then
            Dim ans As Integer = MsgBox("Shopping list was Changed. Do you want to save?", MsgBoxStyle.YesNoCancel, "Data was changed")
            If ans = MsgBoxResult.Cancel Then
                Return rc
            End If
            ' On No the flag is cleared and the edits are dropped. Yes leaves the flag to
            ' SaveShoppingList, so a failed save keeps the list open and still marked as changed,
            ' as Cancel does.
            If ans = MsgBoxResult.No Then datahaschanged = False
            If ans = MsgBoxResult.Yes Then
                If SaveShoppingList() = False Then
                    Return rc
                End If
            End If
        End If
        ClearAllFields()
        mw.maintslist.Visibility = System.Windows.Visibility.Hidden
        currentfunctionname = ""
        appbodyopen = False
        ' Brings back the app-body background that DisplayNewShopList and ReadSelectedSList set to
        ' 0 while the panel is open.
        GlobalData.mw.AppBodyGrid.Background.Opacity = GlobalData.bgimageopacity
        Return True
    End Function

    ''' <summary>
    ''' Acts on the list chosen through the globals currentitemid and currentitemname rather than on
    ''' shl.
    ''' </summary>
    Public Function DeleteSelectedShoppingList() As Boolean
        Dim rc As Boolean = False
        ' Its own list object, so the list being edited (Me.shl) stays as it was.
        Dim shl As New ShoppingList()
        shl.slistid = CInt(currentitemid)
        shl.slistname = currentitemname

        Dim msg As String = "Delete " + currentitemname + " ?"
        Dim ans As Integer = MsgBox(msg, MsgBoxStyle.YesNo, "Delete Shopping List")
        If ans = vbNo Then
            mw.messages.Text = "Delete cancelled"
            Return rc
        End If

        If shl.DeleteShoppingListDb() = False Then
            Return rc
        End If

        mw.messages.Text = "Shopping list successfully deleted"
        Return True
    End Function

    ''' <summary>
    ''' Opens an empty, unsaved list: insertorupdate False makes the first save an insert, and the
    ''' home store from the settings is selected before the panel is bound to shl.
    ''' </summary>
    Public Function DisplayNewShopList() As Boolean
        insertorupdate = False
        currentfunctionname = "shoppinglist"
        mw.messages.Text = ""
        datahaschanged = False

        shl = New ShoppingList()

        shl.slistdate = Today.ToShortDateString

        mw.slmenusource.IsEnabled = True
        mw.maintslist.Visibility = System.Windows.Visibility.Visible

        mw.slistname.Focus()

        ' Sets shl.curstore and shl.sliststoreid; if no store in Shop.storelist has the home store
        ' id, both keep their defaults and the combo box keeps its selection.
        GetSelectedStore(My.Settings.homestoreid)
        mw.slmenusource.ItemsSource = mwMenus.menulist
        mw.maintslist.DataContext = shl
        mw.maintslist.Background.Opacity = GlobalData.bgimageopacity
        GlobalData.mw.AppBodyGrid.Background.Opacity = 0
        appbodyopen = True
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing, with a message and a beep, when no menu is picked in the menu combo box.
    ''' </summary>
    Private Function GetSelectedMenu() As mwMenus
        Dim returnvalue As mwMenus = Nothing
        Dim tempmenu As mwMenus = CType(mw.slmenusource.SelectedItem, mwMenus)
        If tempmenu Is Nothing Then
            mw.messages.Text = "No menu selected."
            Beep()
            Return returnvalue
        Else
            Return tempmenu
        End If
    End Function

    ''' <summary>
    ''' Linear search by storeid. The loop index i becomes the combo box index, the same index that
    ''' NewStoreSelected uses to read Shop.storelist, so the box must list the stores in storelist
    ''' order.
    ''' </summary>
    Private Sub GetSelectedStore(ByVal shopid As Integer)
        For i As Integer = 0 To Shop.storelist.Count - 1
            If Shop.storelist(i).storeid = shopid Then
                shl.curstore = cyreTia.Shop.storelist(i)
                shl.sliststoreid = shl.curstore.storeid
                mw.slshop.SelectedIndex = i
                Exit For
            End If
        Next
    End Sub

    Public Function InsertShoppingList() As Boolean
        Dim rc As Boolean = False
        Dim rdrnbr As Integer
        ' Checks for a duplicate name and date first; nothing is written when the check fails.
        If VerifyShoppingList() = False Then
            Return rc
        End If
        rdrnbr = shl.InsertShoppingListDb()
        ' -1 from InsertShoppingListDb marks a failed insert, and shl.slmsg then holds the reason.
        If rdrnbr = -1 Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If

        ' Reads the new list's id back through a stored procedure keyed on name and date, which
        ' VerifyShoppingList has just shown to be unique in ShoppingList.slist; the items can only
        ' be stored once slistid is known.
        Dim command As New OleDbCommand("GetShoppingListId", DbCommon.conn)
        command.Parameters.AddWithValue("@SList Name", shl.slistname)
        command.Parameters.AddWithValue("@SList Date", shl.slistdate)
        command.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = command.ExecuteReader()
        DbCommon.rdr.Read()
        shl.slistid = CInt(DbCommon.rdr.Item("SListId"))

        rc = shl.InsertShoppingListItems()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If

        ' Builds the display name, the list name plus " - " plus the short date, before the list
        ' joins the in-memory ShoppingList.slist.
        shl.slistfullname = shl.slistname + " - " + shl.slistdate.ToShortDateString
        ShoppingList.slist.Add(shl)

        mw.messages.Text = "New shopping list saved successfully"

        Return True
    End Function

    ''' <summary>
    ''' Callers fill shl.newshoppingitemslist before calling this. The view groups rows by each
    ''' item's sectionname, so the grid shows them under store-section headings.
    ''' </summary>
    Private Function MergeShoppingLists() As Boolean
        shl.CreateShoppingItemsList()

        ' Any merge counts as an edit; ReadSelectedSList clears the flag again after its initial
        ' load.
        datahaschanged = True
        collection = New ListCollectionView(shl.shoppingitemslist)
        collection.GroupDescriptions.Add(New PropertyGroupDescription("sectionname"))
        mw.slitemgrid.ItemsSource = collection
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when a store is selected, items are already loaded and the new batch list
    ''' is not empty; in every other case only the store fields change and it returns False.
    ''' </summary>
    Public Function NewStoreSelected() As Boolean
        Dim rc As Boolean = False
        Dim selstore As Integer
        selstore = GlobalData.mw.slshop.SelectedIndex
        If selstore <> -1 Then
            shl.curstore = cyreTia.Shop.storelist(selstore)
            shl.sliststoreid = shl.curstore.storeid
            ' if shopping items are not null then the store switch
            ' is not part of the initial set up
            If shl.shoppingitemslist Is Nothing = False Then
                ' if store has no items in it then there is no
                ' need to change the section assignment for the items
                If shl.newshoppingitemslist.Count < 1 Then
                    Return rc
                End If
                ' Every current item is read again under the new curstore, and its section, store
                ' name and shopping sequence are copied from shl.si, which ReadIngredientSection
                ' fills for shl.ingredientrec. The list is then regrouped.
                shl.newshoppingitemslist = New List(Of ShoppingList.ShoppingItem)
                shl.ingredientrec = New cyreTia.Ingredient
                For Each si As ShoppingList.ShoppingItem In shl.shoppingitemslist
                    shl.ingredientrec.ingredientid = si.ingredientid
                    rc = shl.ReadIngredientSection()
                    ' A failure midway leaves the items before it already updated for the new
                    ' store and the rest unchanged.
                    If rc = False Then
                        mw.messages.Text = shl.slmsg
                        Beep()
                        Return rc
                    End If
                    si.sectionname = shl.si.sectionname
                    si.storename = shl.si.storename
                    si.shoppingsequence = shl.si.shoppingsequence
                    shl.newshoppingitemslist.Add(si)
                Next
                MergeShoppingLists()
                Return True
            End If
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Copies the header fields into a fresh ShoppingList so edits do not touch the entry in
    ''' ShoppingList.slist; UpdateShoppingList later puts shl in its place.
    ''' </summary>
    Public Function ReadSelectedSList(ByRef selslist As ShoppingList) As Boolean
        Dim rc As Boolean = False
        mw.messages.Text = ""
        datahaschanged = False
        insertorupdate = True
        currentfunctionname = "shoppinglist"
        shl = New ShoppingList()
        shl.slistid = selslist.slistid
        shl.slistname = selslist.slistname
        shl.slistdate = selslist.slistdate
        shl.slistregular = selslist.slistregular
        shl.sliststoreid = selslist.sliststoreid
        shl.slistmenuid = selslist.slistmenuid
        shl.slistfullname = selslist.slistfullname

        ' A nonzero slistregular means regulars were added already, so that button is hidden;
        ' VerifyShoppingList reads this visibility back when saving.
        If shl.slistregular <> 0 Then
            mw.sladdregulars.Visibility = System.Windows.Visibility.Collapsed
            mw.sladdlabel.Visibility = System.Windows.Visibility.Collapsed
        End If
        If shl.slistmenuid <> 0 Then
            mw.slgetmenu.Visibility = System.Windows.Visibility.Collapsed
            For Each tmenu As mwMenus In mwMenus.menulist
                If tmenu.menuid = shl.slistmenuid Then
                    shl.menurec = tmenu
                    mw.slmenusource.SelectedItem = tmenu
                    mw.slmenusource.IsEnabled = False
                End If
            Next
            ' Relies on shl.menurec having been found in mwMenus.menulist by the loop above.
            mw.slmenusource.Text = shl.menurec.menuname
        End If
        ' The store is set before the items are read and located, so AddLocationInfo runs with
        ' shl.curstore already chosen.
        GetSelectedStore(shl.sliststoreid)
        rc = shl.ReadShoppingListItemsDB()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If

        rc = shl.AddLocationInfo()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If

        MergeShoppingLists()

        mw.maintslist.Visibility = System.Windows.Visibility.Visible

        mw.slistname.Focus()
        mw.slmenusource.ItemsSource = mwMenus.menulist
        mw.maintslist.DataContext = shl
        mw.maintslist.Background.Opacity = GlobalData.bgimageopacity
        mw.AppBodyGrid.Background.Opacity = 0
        ' Cleared again because MergeShoppingLists set it, so a list that was only opened is not
        ' reported as changed.
        datahaschanged = False
        appbodyopen = True
        Return True
    End Function

    ''' <summary>
    ''' opt 2 adds the regular ingredients, opt 1 adds the ingredients of the selected menu; any
    ''' other value adds nothing, but the location and merge steps still run on the empty batch.
    ''' </summary>
    Public Sub ReadShopList(ByVal opt As Integer)
        shl.newshoppingitemslist = New List(Of ShoppingList.ShoppingItem)
        Dim rc As Boolean = False
        Select Case opt
            Case 2
                ' include common items
                For Each ing As Ingredient In Ingredient.ingredientlist
                    ' appearsinshoppinglist 1 adds the item unticked and 2 adds it ticked; for
                    ' example an ingredient with 2 gets isselected 1, and one with 0 is skipped.
                    If ing.appearsinshoppinglist = 1 Or ing.appearsinshoppinglist = 2 Then
                        Dim si As New ShoppingList.ShoppingItem
                        si.ingredientid = ing.ingredientid
                        si.ingredientname = ing.ingredientname
                        If ing.appearsinshoppinglist = 2 Then
                            si.isselected = 1
                        Else
                            si.isselected = 0
                        End If
                        si.origin = originenum.regular
                        si.appearsinshoppinglist = ing.appearsinshoppinglist
                        si.preferredbrand = ing.preferredbrand
                        si.defaultquantity = ing.defaultquantity
                        shl.newshoppingitemslist.Add(si)
                    End If
                Next
            Case 1
                ' you have to get the ingredients from the menu
                ' make sure a menu is selected
                shl.menurec = GetSelectedMenu()
                If shl.menurec Is Nothing = True Then
                    mw.messages.Text = "No Menu selected"
                    Beep()
                    Return
                End If
                shl.slistmenuid = shl.menurec.menuid
                rc = shl.ReadMenuShoppingListIngredients()
                If rc = False Then
                    mw.messages.Text = shl.slmsg
                    Beep()
                    Return
                End If
                mw.slmenusource.Text = shl.menurec.menuname
        End Select
        rc = shl.AddLocationInfo()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return
        End If
        MergeShoppingLists()
        ' Hides the button of the source just used, so regulars and a menu can each be added once
        ' per list, and locks the menu choice.
        If opt = 1 Then
            mw.slgetmenu.Visibility = System.Windows.Visibility.Collapsed
            mw.slmenusource.IsEnabled = False
            mw.slmenusource.SelectedItem = shl.menurec
        Else
            mw.sladdregulars.Visibility = System.Windows.Visibility.Collapsed
            mw.sladdlabel.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

    Public Function SaveShoppingList() As Boolean
        Dim rc As Boolean = False
        ' Moving focus off the edit box lets a text binding that updates on lost focus push its
        ' value into shl before saving.
        GlobalData.mw.messages.Focus()
        GlobalData.mw.messages.Text = ""
        If insertorupdate = False Then
            rc = InsertShoppingList()
            If rc = False Then
                Return rc
            End If
        Else
            rc = UpdateShoppingList()
            If rc = False Then
                Return rc
            End If
        End If
        ' After the first successful save the list exists in the database, so later saves update
        ' it.
        insertorupdate = True
        ' Setting the source to Nothing and back makes the list control read ShoppingList.slist
        ' again, showing an added or replaced entry.
        GlobalData.mw.slistitemscat.ItemsSource = Nothing
        GlobalData.mw.slistitemscat.ItemsSource = ShoppingList.slist
        datahaschanged = False
        Return True
    End Function

    Public Function UpdateShoppingList() As Boolean
        Dim rc As Boolean = False
        GlobalData.mw.messages.Text = ""

        If VerifyShoppingList() = False Then
            Return rc
        End If

        rc = shl.UpdateShoppingListDb()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If
        ' all ok so insert the shopping list items
        rc = shl.DeleteShoppingListItems()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If
        rc = shl.InsertShoppingListItems()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If

        ' update the list object to reflect the new updates
        shl.slistfullname = shl.slistname + " - " + shl.slistdate.ToShortDateString
        Dim indx As Integer = 0
        ' Swaps the in-memory entry with the same slistid for shl; if none matches,
        ' ShoppingList.slist is left as it was.
        For Each slrec As ShoppingList In ShoppingList.slist
            If slrec.slistid = shl.slistid Then
                ShoppingList.slist(indx) = shl
                Exit For
            End If
            indx += 1
        Next

        mw.messages.Text = "Shopping list updated successfully"
        Return True
    End Function

    Private Function VerifyShoppingList() As Boolean
        Dim rc As Boolean = False
        ' The name comes from the text box, not from shl, and is compared trimmed and in lower
        ' case; for example an existing "Weekly" and a typed "  weekly " on the same date both
        ' give "weekly - " followed by that date.
        Dim newshoplist As String = mw.slistname.Text + " - " + shl.slistdate.ToShortDateString
        ' A collapsed add-regulars button means regulars were added, which is stored as
        ' slistregular 1.
        If mw.sladdregulars.Visibility = System.Windows.Visibility.Collapsed Then
            shl.slistregular = 1
        Else
            shl.slistregular = 0
        End If

        For Each slrec As ShoppingList In ShoppingList.slist
            Dim oldslistname As String = slrec.slistname.Trim.ToLower + " - " + slrec.slistdate.ToShortDateString
            If oldslistname = newshoplist.Trim.ToLower Then
                ' A match on name and date is only allowed when it is the list being edited itself
                ' (same slistid); for an Integer, Nothing compares as 0, so a stored entry with id
                ' 0 always conflicts.
                If (slrec.slistid = Nothing) Or (slrec.slistid <> shl.slistid) Then
                    mw.messages.Text = "Shopping list with " + newshoplist + " already exists. Please choose another name or date."
                    Beep()
                    Return rc
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' sender is the grid row that was clicked; its bound item becomes shl.si before
    ''' ReadShoppingListIngredients runs, and the popup opens anchored to that row.
    ''' </summary>
    Public Function DisplayPopUp(ByVal sender As Object) As Boolean
        Dim rc As Boolean = False

        Dim dgr As DataGridRow
        dgr = CType(sender, DataGridRow)

        shl.si = CType(dgr.Item, ShoppingList.ShoppingItem)
        mw.slpopup.PlacementTarget = sender

        mw.slingredients.ItemsSource = Nothing
        rc = shl.ReadShoppingListIngredients()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If
        mw.slingredients.ItemsSource = shl.shoppinglistingredients

        mw.slpopup.IsOpen = True
        Return True
    End Function

    ''' <summary>
    ''' Expects shl.ingredientrec to already hold the typed ingredient name; IsIngredientInList
    ''' reports index -1 when the name is not found, and nothing is added.
    ''' </summary>
    Public Function AddManualItem() As Boolean
        Dim rc As Boolean = False
        mw.messages.Text = ""
        Dim tobj As New cyreTia.DbCommon.returndata()
        tobj.searchstring = shl.ingredientrec.ingredientname
        shl.ingredientrec.IsIngredientInList(tobj)
        If tobj.index = -1 Then
            mw.messages.Text = "Ingredient " + shl.ingredientrec.ingredientname + " does not exist. Add failed."
            Beep()
            Return rc
        End If
        ' Fills shl.si with the ingredient's section data; the brand and quantity typed by the
        ' user are then set on it, and it is added ticked as a one-item batch.
        rc = shl.ReadIngredientSection()
        If rc = False Then
            mw.messages.Text = shl.slmsg
            Beep()
            Return rc
        End If

        shl.newshoppingitemslist = New List(Of ShoppingList.ShoppingItem)
        shl.si.preferredbrand = mw.slmanualbrand.Text
        shl.si.defaultquantity = mw.slmanualqty.Text
        shl.si.isselected = 1
        shl.newshoppingitemslist.Add(shl.si)
        MergeShoppingLists()
        mw.slmanualqty.Text = ""
        mw.slmanualbrand.Text = ""
        mw.slmanin.Clear()
        mw.slmanin.SetFocus()

        ' The manual-add button stays disabled after a successful add.
        mw.sladdmanual.IsEnabled = False
        mw.messages.Text = "Item " + shl.ingredientrec.ingredientname + " successfully added."
        Return True

    End Function

End Class
