' Holds one shopping list's header fields and items, and moves them between the database and
' in-memory collections through OleDb stored procedures run on conn, reading through the shared
' reader rdr. Items are staged in newshoppingitemslist from saved rows, menu ingredients and
' section lookups. CreateShoppingItemsList then sorts that staging list by shop sequence and name
' and merges repeated ingredients into shoppingitemslist. The shared slist collection holds every
' list read by ReadAllShoppingLists and drops a list's entry when DeleteShoppingListDb succeeds.
' Failures are reported through slmsg or dberrormsg alongside a Boolean or count result.
Imports System.Collections.ObjectModel
Public Class ShoppingList

    ''' <summary>
    ''' Shared across all instances, so every ShoppingList object sees the same collection of saved
    ''' lists.
    ''' </summary>
    Public Shared slist As ObservableCollection(Of ShoppingList)
    ''' <summary>
    ''' Merged result of CreateShoppingItemsList, holding at most one entry for each run of equal
    ''' ingredient ids in the sorted staging list; InsertShoppingListItems saves from here.
    ''' </summary>
    Public shoppingitemslist As ObservableCollection(Of ShoppingItem)
    ''' <summary>
    ''' Staging list that the read methods fill and CreateShoppingItemsList sorts; it is never
    ''' cleared by CreateShoppingItemsList, so a second call also sees the items added by the first.
    ''' </summary>
    Public newshoppingitemslist As New List(Of ShoppingItem)
    Public shoppinglistingredients As ObservableCollection(Of ShoppingListIngredient)
    ''' <summary>
    ''' Scratch item rebuilt by ReadIngredientSection and ReadMenuShoppingListIngredients;
    ''' AddLocationInfo and ReadShoppingListIngredients read it afterwards, so it must be set by the
    ''' right call first.
    ''' </summary>
    Public si As ShoppingItem
    Public ingredientrec As Ingredient
    Public menurec As New mwMenus
    ''' <summary>
    ''' Must be set before ReadIngredientSection or AddLocationInfo run, since both read its id and
    ''' store name.
    ''' </summary>
    Public curstore As Shop
    Public slmsg As String
    Public Property slistid As Integer
    Public Property slistname As String
    Public Property slistdate As Date
    Public Property slistregular As Integer
    Public Property slistmenuid As Integer
    Public Property sliststoreid As Integer
    Public Property slistfullname As String

    Public Sub CreateShoppingItemsList()
        ' Starts at 0, so the first sorted item opens a new entry unless its ingredient id is also
        ' 0.
        Dim lastingredientid As Integer = 0
        Dim shopitem As ShoppingItem
        If shoppingitemslist Is Nothing Then
            shoppingitemslist = New ObservableCollection(Of ShoppingItem)
        End If

        ' Existing entries are appended after whatever the read methods staged, so old and newly
        ' read items are merged together.
        For Each shopitem In shoppingitemslist
            shopitem.newitem = newitemenum.olditem
            newshoppingitemslist.Add(shopitem)
        Next
        'N.B. At this point newshoppinglist contains copies of shoppingitemslist
        newshoppingitemslist.Sort(AddressOf SortIt)
        ' Cleared only after the copy, so no item is lost while it is rebuilt.
        shoppingitemslist.Clear()

        For indx As Integer = 0 To newshoppingitemslist.Count - 1
            shopitem = newshoppingitemslist(indx)
            ' Duplicates are merged only when they sit next to each other after the sort, which
            ' holds when entries for one ingredient share sequence and name.
            If lastingredientid <> shopitem.ingredientid Then
                shopitem.newitem = newitemenum.olditem
                shoppingitemslist.Add(shopitem) ' Add the one from newshoppingitemslist so that newitem and other fields can be set there
                lastingredientid = shopitem.ingredientid
            Else
                ' The first entry kept for an ingredient can be ticked by a later duplicate; an
                ' exclusion flag of 2 unticks it only when the duplicate is not itself ticked.
                If shopitem.isselected = 1 Then  'Ingredient already internally flagged as selected
                    shoppingitemslist((shoppingitemslist.Count - 1)).isselected = 1 ' So flag it selected if it appears again in another recipe
                ElseIf shopitem.appearsinshoppinglist = 2 Then 'Only the internal ingredient flags an item as excluded
                    shoppingitemslist((shoppingitemslist.Count - 1)).isselected = 0
                End If
                ' Menu origin wins, so an ingredient that came from both a manual entry and a menu
                ' is recorded as a menu item.
                If shopitem.origin = originenum.menu Then
                    shoppingitemslist((shoppingitemslist.Count - 1)).origin = originenum.menu
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Looks up the shop section of every staged item for curstore and copies its section, sequence
    ''' and store name back, marking each as a new item. Returns False at the first failed lookup,
    ''' leaving items before it already updated and later ones untouched.
    ''' </summary>
    Public Function AddLocationInfo() As Boolean
        AddLocationInfo = False
        For Each shopitem In newshoppingitemslist
            ' Only the id is set, so the scratch item built by ReadIngredientSection has no name,
            ' brand or quantity; only section, sequence and store name are copied from it.
            ingredientrec = New Ingredient()
            ingredientrec.ingredientid = shopitem.ingredientid
            If ReadIngredientSection() Then
                shopitem.sectionname = si.sectionname
            Else
                Exit Function
            End If
            shopitem.shoppingsequence = si.shoppingsequence
            shopitem.storename = si.storename
            shopitem.newitem = newitemenum.newitem
        Next
        AddLocationInfo = True
    End Function
    ''' <summary>
    ''' Orders items by a built key: three-digit sequence, name padded to 50 characters, then the
    ''' newitem value. For example, sequence 5 and name Milk give "005Milk" followed by 46 spaces
    ''' and the newitem digit, so items with the default sequence 999 sort after all lower
    ''' sequences.
    ''' </summary>
    Private Function SortIt(item1 As ShoppingItem, item2 As ShoppingItem) As Integer

        If item1 Is Nothing Then
            ' A missing first item sorts after the second.
            Return 1
        End If

        Dim s1 As String = String.Format("{0:D3}", item1.shoppingsequence) + item1.ingredientname.PadRight(50, " ") +
                                                            String.Format("{0:D1}", item1.newitem.ToString())


        Dim s2 As String = String.Format("{0:D3}", item2.shoppingsequence) + item2.ingredientname.PadRight(50, " ") +
                                                            String.Format("{0:D1}", item2.newitem.ToString())

        ' Ordinal position follows String.Compare's culture-aware comparison, so case and accents
        ' may affect order between equal sequences.
        SortIt = String.Compare(s1, s2)

        Return SortIt
    End Function
    Public Class ShoppingItem

        ''' <summary>
        ''' Set from originenum: manual for section lookups and menu for menu ingredients.
        ''' </summary>
        Public Property origin As Integer
        Public Property ingredientid As Integer
        Public Property ingredientname As String
        ''' <summary>
        ''' Seen values are 1 for ticked, 0 for unticked and -1 for a freshly looked-up item.
        ''' </summary>
        Public Property isselected As Integer
        Public Property appearsinshoppinglist As Integer
        Public Property preferredbrand As String
        Public Property defaultquantity As String
        Public Property sectionname As String
        Public Property shoppingsequence As Integer
        Public Property storename As String
        Public Property newitem As Integer

    End Class
    ''' <summary>
    ''' One row of a recipe's use of an ingredient within a menu, already formatted for display.
    ''' </summary>
    Public Class ShoppingListIngredient
        Public Property recipename As String
        Public Property quantity As String
        Public Property preferredbrand As String
        Public Property numberofpeople As Integer
        Public Property dateofmeal As String
    End Class


    ''' <summary>
    ''' Failures are reported through dberrormsg, not the return value, which is True once the
    ''' command has been attempted.
    ''' </summary>
    Public Function DeleteIngredientShoppingListItem(ingid As Integer) As Boolean
        ' Will not delete if ingredient appears in another menu on same date

        DeleteIngredientShoppingListItem = False
        dberrormsg = ""
        Dim DelCmd As New OleDb.OleDbCommand("DeleteIngredientShoppingListItem", conn)
        ' OleDb binds stored-procedure parameters by position, so the parameter name is
        ' descriptive only.
        DelCmd.Parameters.AddWithValue("@Ingredient Id", ingid.ToString)
        DelCmd.CommandType = CommandType.StoredProcedure


        Try
            Dim numrecs As Integer = DelCmd.ExecuteNonQuery()
        Catch thisException As Exception
            dberrormsg = "Error while deleting ingredient's shopping list items." + thisException.Message
            Beep()
        End Try

        Return True


    End Function

    ''' <summary>
    ''' True only when exactly one header row was deleted; zero or several rows leave the default
    ''' False, and database exceptions are not caught here.
    ''' </summary>
    Public Function DeleteShoppingList() As Boolean

        DeleteShoppingList = False
        Dim DelCmd As New OleDb.OleDbCommand("DeleteShoppingList", conn)
        DelCmd.Parameters.AddWithValue("@SList Id", slistid.ToString)
        DelCmd.CommandType = CommandType.StoredProcedure

        Dim numrecs As Integer
        numrecs = DelCmd.ExecuteNonQuery()

        If numrecs = 1 Then
            Return True
        End If
    End Function

    Public Function DeleteShoppingListDb() As Boolean
        DeleteShoppingListDb = False

        ' Items are deleted before the header, so a failed item delete stops before the list
        ' itself is removed.
        If DeleteShoppingListItems() = False Then
            Exit Function
        End If

        If DeleteShoppingList() = False Then
            Exit Function
        End If

        ' slx counts the position of the matching entry so it can be removed by index; the loop
        ' exits right after removal so the collection is not walked after it changes.
        Dim slx As Integer = 0
        For Each sline In slist
            If sline.slistid = slistid Then
                slist.Remove(slist(slx))
                Exit For
            Else
                slx = slx + 1
            End If
        Next

        Return True

    End Function
    Public Function DeleteShoppingListItems() As Boolean
        slmsg = ""
        DeleteShoppingListItems = False
        Dim SetCmd As New OleDb.OleDbCommand("DeleteShoppingListItems", conn)
        SetCmd.Parameters.AddWithValue("@SList Id", slistid.ToString)
        SetCmd.CommandType = CommandType.StoredProcedure

        Dim numrecs As Integer = SetCmd.ExecuteNonQuery()

        ' ExecuteNonQuery returns the rows affected, so 0 also counts as success and a list with
        ' no items can be deleted.
        If numrecs > -1 Then
            Return True
        End If
        slmsg = "Error while deleting shopping list items."
        Beep()

    End Function

    ''' <summary>
    ''' Returns the CountOfIngredients value from the last row read, 0 if no row comes back, or -1
    ''' if the query throws.
    ''' </summary>
    Public Function GetIngredientShoppingListCount(ingid As Integer) As Integer
        Dim getcmd As New OleDb.OleDbCommand("GetIngredientShoppingListCount", conn)
        dberrormsg = ""
        Dim errorcount As Integer = -1
        getcmd.CommandType = CommandType.StoredProcedure
        getcmd.Parameters.AddWithValue("@Ingredient Id", ingid.ToString)

        Try
            rdr = getcmd.ExecuteReader()
            Do While rdr.Read()
                GetIngredientShoppingListCount = CInt(rdr("CountOfIngredients"))
            Loop
        Catch thisException As Exception
            dberrormsg = "Error reading shopping list count. " + thisException.Message
            Return errorcount
        End Try

        Return GetIngredientShoppingListCount
    End Function

    ''' <summary>
    ''' Returns the number of rows inserted, or -1 with slmsg set if the command throws.
    ''' </summary>
    Public Function InsertShoppingListDb() As Integer
        Dim getcmd As New OleDb.OleDbCommand("InsertShoppingList", conn)
        Dim numrecs As Integer
        slmsg = ""
        getcmd.CommandType = CommandType.StoredProcedure
        InsertShoppingListDb = -1 ' Default is no records inserted

        ' Parameters are bound by position in OleDb, so this order must match the procedure's
        ' parameter order.
        getcmd.Parameters.AddWithValue("@SList Name", slistname)
        getcmd.Parameters.AddWithValue("@SList Date", slistdate)
        getcmd.Parameters.AddWithValue("@SList Regular", slistregular)
        getcmd.Parameters.AddWithValue("@SList Menu Id", slistmenuid)
        getcmd.Parameters.AddWithValue("@SList Store Id", sliststoreid)

        Try
            numrecs = getcmd.ExecuteNonQuery()
        Catch thisException As Exception
            slmsg = "Add New Shopping List Error" + thisException.Message
            Beep()
            Exit Function
        End Try

        Return numrecs

    End Function
    Public Function InsertShoppingListItems() As Boolean
        slmsg = ""
        InsertShoppingListItems = False
        ' A list saved before any item was added has no item list.
        If shoppingitemslist Is Nothing Then Return True
        ' One command per item; the first item that does not insert exactly one row stops the
        ' loop, and rows already inserted stay in the database.
        For Each shopitem In shoppingitemslist
            Dim SetCmd As New OleDb.OleDbCommand("InsertShoppingListItems", conn)
            SetCmd.CommandType = CommandType.StoredProcedure
            SetCmd.Parameters.AddWithValue("@SList Id", slistid)
            SetCmd.Parameters.AddWithValue("@Ingredient Id", shopitem.ingredientid)
            ' In Visual Basic a string equals Nothing when it is Nothing or empty, so an empty
            ' quantity is stored as a database null too.
            If shopitem.defaultquantity = Nothing Then
                SetCmd.Parameters.AddWithValue("@SL Quantity", DBNull.Value)
            Else
                SetCmd.Parameters.AddWithValue("@SL Quantity", shopitem.defaultquantity)
            End If
            If shopitem.preferredbrand = Nothing Then
                SetCmd.Parameters.AddWithValue("@Preferred Brand", DBNull.Value)
            Else
                SetCmd.Parameters.AddWithValue("@Preferred Brand", shopitem.preferredbrand)
            End If

            SetCmd.Parameters.AddWithValue("@SL Origin", shopitem.origin)
            SetCmd.Parameters.AddWithValue("@SL Ticked", shopitem.isselected)

            Dim numrecs As Integer = SetCmd.ExecuteNonQuery()
            If numrecs <> 1 Then
                slmsg = "Insert shopping list items failed"
                Return False
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Replaces slist with a fresh collection of every saved list; exceptions from the reader are
    ''' not caught here.
    ''' </summary>
    Public Shared Function ReadAllShoppingLists() As Boolean
        Dim getcmd As New OleDb.OleDbCommand("ReadAllShoppingLists", conn)
        Dim slrec As ShoppingList
        ReadAllShoppingLists = False

        slist = New ObservableCollection(Of ShoppingList)

        getcmd.CommandType = CommandType.StoredProcedure

        rdr = getcmd.ExecuteReader

        Do While rdr.Read()
            slrec = New ShoppingList
            slrec.slistid = CInt(rdr("SListId"))
            slrec.slistname = CStr(rdr("SListName"))
            slrec.slistdate = CDate(rdr("SlistDate"))
            slrec.slistregular = CInt(rdr("SListRegular"))
            slrec.slistmenuid = CInt(rdr("SListMenuId"))
            slrec.sliststoreid = CInt(rdr("SListStoreId"))
            ' Display name is the list name, " - ", then the date in short date format.
            slrec.slistfullname = slrec.slistname + " - " + slrec.slistdate.ToShortDateString
            slist.Add(slrec)

        Loop

        Return True

    End Function
    ''' <summary>
    ''' Builds si for ingredientrec's ingredient in curstore, returning False with slmsg set if the
    ''' query throws. A null section or sequence, or no row at all, falls back to "Unknown" and 999,
    ''' so such items sort to the end.
    ''' </summary>
    Public Function ReadIngredientSection() As Boolean
        ReadIngredientSection = False
        slmsg = ""
        Dim getcmd As OleDb.OleDbCommand
        getcmd = New OleDb.OleDbCommand("ReadIngredientSection", conn)
        getcmd.Parameters.AddWithValue("@Ingredient Id", ingredientrec.ingredientid.ToString)
        getcmd.Parameters.AddWithValue("@Store Id", curstore.storeid.ToString)

        getcmd.CommandType = CommandType.StoredProcedure
        Try
            rdr = getcmd.ExecuteReader()

            si = New ShoppingItem
            si.origin = originenum.manual
            si.ingredientid = ingredientrec.ingredientid
            si.ingredientname = ingredientrec.ingredientname
            si.isselected = -1
            si.preferredbrand = ingredientrec.preferredbrand
            si.defaultquantity = ingredientrec.defaultquantity
            si.storename = curstore.storename


            If rdr.Read() Then

                If rdr("SectionName") IsNot DBNull.Value Then
                    si.sectionname = rdr("SectionName")
                Else
                    si.sectionname = "Unknown"
                End If

                If rdr("ShoppingSequence") IsNot DBNull.Value Then
                    si.shoppingsequence = rdr("ShoppingSequence")
                Else
                    si.shoppingsequence = 999
                End If


            Else  ' Nothing returned by ReadIngredientSection - shouldn't happen
                si.sectionname = "Unknown"
                si.shoppingsequence = 999
            End If
            ' Closed on both paths so the shared reader does not hold the connection for the next
            ' command.
            rdr.Close()

        Catch thisException As Exception
            If Not rdr Is Nothing Then rdr.Close()
            slmsg = "Error reading shopping item. " + thisException.Message
            Exit Function
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Replaces the staging list with the saved items of list slistid; section and sequence are not
    ''' read, so they stay empty and 0 until AddLocationInfo fills them.
    ''' </summary>
    Public Function ReadShoppingListItemsDB() As Boolean


        Dim getcmd As New OleDb.OleDbCommand("ReadShoppingListItems", conn)
        ReadShoppingListItemsDB = False

        newshoppingitemslist = New List(Of ShoppingItem)

        getcmd.CommandType = CommandType.StoredProcedure
        getcmd.Parameters.AddWithValue("@SList Id", slistid)

        rdr = getcmd.ExecuteReader

        Dim shopitem As ShoppingItem
        Do While rdr.Read()
            shopitem = New ShoppingItem
            shopitem.origin = CInt(rdr("SLOrigin"))
            shopitem.ingredientid = CInt(rdr("IngredientId"))
            shopitem.ingredientname = CStr(rdr("IngredientName"))
            shopitem.isselected = CInt(rdr("SLTicked"))
            ' Null brand and quantity map to Nothing, which InsertShoppingListItems turns back
            ' into database nulls.
            If rdr("PreferredBrand") Is DBNull.Value Then
                shopitem.preferredbrand = Nothing
            Else
                shopitem.preferredbrand = CStr(rdr("PreferredBrand"))
            End If
            If rdr("SLQuantity") Is DBNull.Value Then
                shopitem.defaultquantity = Nothing
            Else
                shopitem.defaultquantity = CStr(rdr("SLQuantity"))
            End If

            newshoppingitemslist.Add(shopitem)

        Loop

        Return True


    End Function
    ''' <summary>
    ''' Appends every ingredient of menurec's menu to the staging list as a ticked menu item without
    ''' clearing it first, so calling it after ReadShoppingListItemsDB combines saved and menu
    ''' items.
    ''' </summary>
    Public Function ReadMenuShoppingListIngredients() As Boolean
        ReadMenuShoppingListIngredients = False
        Dim getcmd As OleDb.OleDbCommand
        slmsg = ""

        getcmd = New OleDb.OleDbCommand("ReadMenuShoppingListIngredients", conn)
        getcmd.Parameters.AddWithValue("@Menu Id", menurec.menuid.ToString)
        getcmd.CommandType = CommandType.StoredProcedure
        Try
            rdr = getcmd.ExecuteReader()
            Do While rdr.Read
                si = New ShoppingItem
                si.ingredientid = CInt(rdr("IngredientId"))
                si.ingredientname = CStr(rdr("IngredientName"))
                si.appearsinshoppinglist = CInt(rdr("AppearsInShoppingList"))
                si.isselected = 1
                If rdr("PreferredBrand") IsNot DBNull.Value Then
                    si.preferredbrand = rdr("PreferredBrand")
                Else
                    si.preferredbrand = Nothing
                End If
                If rdr("DefaultQuantity") IsNot DBNull.Value Then
                    si.defaultquantity = rdr("DefaultQuantity")
                Else
                    si.defaultquantity = Nothing
                End If
                si.origin = originenum.menu
                newshoppingitemslist.Add(si)
            Loop

        Catch thisException As Exception
            slmsg = "Error reading menu shopping items " + thisException.Message
            Exit Function
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Lists each recipe in menurec's menu that uses si's ingredient, with meal date as day/month
    ''' and the quantity scaled to the menu's number of people, shown as a fraction with its unit.
    ''' </summary>
    Public Function ReadShoppingListIngredients() As Boolean

        Dim getcmd As OleDb.OleDbCommand
        ReadShoppingListIngredients = False
        slmsg = ""

        getcmd = New OleDb.OleDbCommand("ReadShoppingListIngredients", conn)

        Dim slingredient As ShoppingListIngredient
        shoppinglistingredients = New ObservableCollection(Of ShoppingListIngredient)


        getcmd.Parameters.AddWithValue("@Menu Id", menurec.menuid)
        getcmd.Parameters.AddWithValue("@Ingredient Id", si.ingredientid.ToString)
        getcmd.CommandType = CommandType.StoredProcedure
        Try

            rdr = getcmd.ExecuteReader()

            Dim db_quantity As Single
            Dim db_quantitystr As String
            Dim mealdate As Date
            Do While rdr.Read()
                slingredient = New ShoppingListIngredient
                mealdate = rdr("DateOfMeal")
                slingredient.dateofmeal = String.Format("{0:dd/MM}", mealdate)
                slingredient.recipename = rdr("RecipeName")
                If rdr("Quantity") IsNot DBNull.Value Then
                    db_quantity = CSng(rdr("Quantity"))

                    db_quantitystr = db_quantity.ToString
                    slingredient.quantity = DecimalToFraction(db_quantitystr)

                Else
                    ' An empty quantity also equals Nothing in the check below, so no scaling is
                    ' attempted.
                    slingredient.quantity = ""
                End If
                If rdr("NumberOfPeople") IsNot DBNull.Value Then
                    slingredient.numberofpeople = CInt(rdr("NumberOfPeople"))
                Else
                    slingredient.numberofpeople = 0
                End If

                ' Scaling is skipped when the recipe has no people count, which also avoids
                ' dividing by zero.
                If slingredient.numberofpeople <> 0 And Not (slingredient.quantity = Nothing) Then
                    If menurec.numberofpeople <> slingredient.numberofpeople Then
                        ' Multiplies before dividing: a recipe for 4 using 2, served to 6, gives 2
                        ' * 6 / 4 = 3, formatted as "3.000" before conversion to a fraction.
                        db_quantity = db_quantity * menurec.numberofpeople
                        db_quantity = db_quantity / slingredient.numberofpeople
                        db_quantitystr = db_quantity.ToString("N3")
                        slingredient.quantity = DecimalToFraction(db_quantitystr)
                    End If
                End If

                ' The unit is appended after scaling so the conversion only ever sees a number.
                If rdr("MeasurementUnitName") IsNot DBNull.Value Then
                    slingredient.quantity += " " + rdr("MeasurementUnitName")
                End If

                shoppinglistingredients.Add(slingredient)
            Loop

        Catch thisException As Exception
            slmsg = "Error reading recipe ingredients. " + thisException.Message
            Exit Function

        End Try

        Return True
    End Function
    ''' <summary>
    ''' Writes the header fields back for slistid; the Id is added last to match the procedure's
    ''' positional parameter order. Success means the command ran without an exception; the
    ''' affected-row count is not checked.
    ''' </summary>
    Public Function UpdateShoppingListDb() As Boolean

        Dim setcmd As New OleDb.OleDbCommand("UpdateShoppingList", conn)
        UpdateShoppingListDb = False
        Dim numrecs As Integer
        slmsg = ""
        setcmd.CommandType = CommandType.StoredProcedure
        setcmd.Parameters.AddWithValue("@SList Name", slistname)
        setcmd.Parameters.AddWithValue("@SList Date", slistdate)
        setcmd.Parameters.AddWithValue("@SList Regular", slistregular)
        setcmd.Parameters.AddWithValue("@SList Menu Id", slistmenuid)
        setcmd.Parameters.AddWithValue("@SList Store Id", sliststoreid)
        setcmd.Parameters.AddWithValue("@SList Id", slistid)

        Try
            numrecs = setcmd.ExecuteNonQuery()
        Catch thisException As Exception
            slmsg = "Update Shopping List error." + thisException.Message
            Exit Function
        End Try

        Return True

    End Function
End Class
