' Drives the menu maintenance panel of the main window: it builds a new menu from a template, lets
' the user edit its rows, and saves, deletes or closes it. The working menu bm holds a flat
' MenuViewlist of date, meal and recipe rows bound to the menu list box, plus chosenrecipes, the
' recipe ids and dates already placed, which ChooseRecipe checks so category rows avoid recipes
' used too recently. A new menu goes through DisplayNewMenu, MenuTemplateChanged and BuildMenu,
' while an existing one is loaded by ReadSelectedMenu. Both are then edited row by row and end in
' SaveMenu, which inserts or updates according to insertorupdate, and in CloseMenu. All screen
' access goes through GlobalData.mw, and status text goes to its messages box.
Imports cyreTia.DbCommon
Imports System.Data.OleDb
Imports cyreTia
Imports System.Windows.Controls


''' <summary>
''' Holds the working menu and the flags that decide how it is saved; every public method reads or
''' changes the same bm, so calls from the window share one state.
''' </summary>
Public Class MtnMenus

    ''' <summary>
    ''' The menu being built or edited; DisplayNewMenu replaces it with an empty menu and
    ''' ReadSelectedMenu with a clone of the chosen one, and its MenuViewlist is the ItemsSource of
    ''' menulb.
    ''' </summary>
    Public bm As New mwMenus
    ''' <summary>
    ''' Rebuilt from scratch on each ChooseRecipe call and only read there.
    ''' </summary>
    Private candidaterecipes As List(Of RecipeNames)
    ''' <summary>
    ''' Start date of the menu: set by BuildMenu from the start date box or by PopulateDialogFields
    ''' from bm, then used for the duplicate-name check and for InsertMenuMeals.
    ''' </summary>
    Private newdate As Date
    ''' <summary>
    ''' Filled by BuildMenu when the source is a template; its templatemeallist supplies the rows of
    ''' the new menu.
    ''' </summary>
    Private mt As New mwTemplates   'copy of selected template
    Private menutemplate As New mwTemplates
    ''' <summary>
    ''' Set only around GetSelectedSource in ReadSelectedMenu, so that selecting the saved template
    ''' in the combo makes MenuTemplateChanged exit instead of overwriting name, days and source.
    ''' </summary>
    Private readingbmenurecord As Boolean = False   'used to indicate that 1 readingbmenurecord is executing
    ''' <summary>
    ''' False after DisplayNewMenu so the first save inserts; True after ReadSelectedMenu or any
    ''' successful save so later saves update the same menu.
    ''' </summary>
    Private insertorupdate As Boolean   'insert or update

    ''' <summary>
    ''' Builds a recipe row from rn, records the recipe with itmdate in chosenrecipes so later
    ''' category picks honour its frequency, then places the row according to adopt. The row's
    ''' categoryid comes from rn: -1 for a recipe picked directly, the requested category for a
    ''' recipe chosen from a category.
    ''' </summary>
    Private Sub AddItemToMenuView(ByVal rn As RecipeNames, ByVal insertidx As Integer, ByVal itmdate As Date, ByVal adopt As Integer)
        'add recipe to list
        bm.MenuViewrec = New MenuView
        bm.MenuViewrec.listlevel = mwMenus.levelno.lvlrecipe
        bm.MenuViewrec.itemid = rn.recipeid
        bm.MenuViewrec.itemname = rn.recipename
        bm.MenuViewrec.categoryid = rn.categoriesid
        Dim CRec As New mwMenus.chosenrecipe
        CRec.recipeid = rn.recipeid
        CRec.datelastused = itmdate
        bm.chosenrecipes.Add(CRec)
        Select Case adopt
            ' Replace inserts the new row just after the old one and then removes the old one, so
            ' the new row ends up at insertidx; with rows A, B, C and insertidx 1, inserting gives
            ' A, B, N, C and removing gives A, N, C.
            Case 0       'replace item
                ' The replaced recipe no longer counts for the frequency rule.
                DeleteFromChosenList(bm.MenuViewlist(insertidx).itemid)
                If insertidx = bm.MenuViewlist.Count - 1 Then    'replaced last item
                    bm.MenuViewlist.Add(bm.MenuViewrec)
                Else
                    bm.MenuViewlist.Insert(insertidx + 1, bm.MenuViewrec)
                End If
                bm.MenuViewlist.RemoveAt(insertidx)
            Case 1       'insert before
                bm.MenuViewlist.Insert(insertidx, bm.MenuViewrec)
            Case 2       'insert after
                ' Past the last row the new row is appended; otherwise it goes directly below the
                ' selected row.
                If insertidx = bm.MenuViewlist.Count - 1 Then    'inserted after last item
                    bm.MenuViewlist.Add(bm.MenuViewrec)
                Else
                    bm.MenuViewlist.Insert(insertidx + 1, bm.MenuViewrec)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Adds a meal row, named after the clicked menu item's header, below the selected row. sender
    ''' must be a MenuItem, since it is assigned to one without a check.
    ''' </summary>
    Public Sub AddMealType(ByVal sender As Object)
        Dim found As Boolean = False
        ' Searching starts one row below the selection; with nothing selected SelectedIndex is -1,
        ' so the search starts at row 0.
        Dim insertidx As Integer = GlobalData.mw.menulb.SelectedIndex + 1
        'find first meal that fits
        While insertidx <= bm.MenuViewlist.Count - 1
            Dim m As MenuView = GlobalData.mw.menulb.Items(insertidx)
            ' Rows whose listlevel is 2 or 3 are stepped over, so the meal lands before the first
            ' row of any other level or, if none follows, at the end.
            If m.listlevel = 3 Or m.listlevel = 2 Then
                insertidx += 1
            Else
                found = True
                Exit While
            End If
        End While
        If Not found Then       'no rows below
            insertidx = bm.MenuViewlist.Count
        End If

        Dim mv As New MenuView
        Dim m3 As MenuItem = sender
        mv.itemid = GetMealTypeId(m3.Header)
        mv.itemname = m3.Header
        mv.listlevel = mwMenus.levelno.lvlmeal
        bm.MenuViewlist.Insert(insertidx, mv)
    End Sub

    ''' <summary>
    ''' Adds a recipe at the selected row, either the recipe in GlobalData.currentitemid (itemtype
    ''' 0) or one chosen from the category in it (itemtype 1), dated by the nearest date row above
    ''' the selection. Returns False when no row is selected or the category has no recipe; with any
    ''' other itemtype nothing is added but the list is still marked changed and True is returned.
    ''' </summary>
    Public Function AddSelectedItem(ByVal itemtype As Integer, ByVal adopt As Integer) As Boolean
        Dim insertidx As Integer = 0

        AddSelectedItem = False

        GlobalData.mw.messages.Text = ""
        insertidx = GlobalData.mw.menulb.SelectedIndex
        If insertidx = -1 Then        'not selected then quit
            GlobalData.mw.messages.Text = "Please select a row in the Meals list"
            Beep()
            Exit Function
        End If
        Dim itmdate As Date = FindItemDate(insertidx)
        Select Case itemtype
            Case 0        'recipe
                Dim rn As RecipeNames
                rn = GlobalCode.FindRecipeNamesRec(GlobalData.currentitemid)
                ' -1 marks the row as picked directly rather than from a category, as BuildMenu
                ' does for template recipe rows.
                rn.categoriesid = -1
                AddItemToMenuView(rn, insertidx, itmdate, adopt)
            Case 1        'category
                Dim rn As RecipeNames
                rn = ChooseRecipe(GlobalData.currentitemid, itmdate)
                If rn Is Nothing Then
                    GlobalData.mw.messages.Text = "No candidate in category " & GlobalData.currentitemname
                    Beep()
                    Exit Function
                Else
                    AddItemToMenuView(rn, insertidx, itmdate, adopt)
                End If
        End Select
        'for now reload listbox
        GlobalData.datahaschanged = True
        ' Setting ItemsSource to Nothing and back makes the list box rebind to the current rows.
        GlobalData.mw.menulb.ItemsSource = Nothing
        GlobalData.mw.menulb.ItemsSource = bm.MenuViewlist
        Return True
    End Function

    ''' <summary>
    ''' Prepares the panel for a brand-new menu: a fresh bm, cleared change flag, template combo
    ''' filled and the meal list hidden until BuildMenu runs.
    ''' </summary>
    Public Function DisplayNewMenu() As Boolean

        DisplayNewMenu = False
        GlobalData.mw.messages.Text = ""
        ' A new menu has no database row yet, so the next SaveMenu must insert.
        insertorupdate = False
        bm = New mwMenus
        GlobalData.currentfunctionname = "menu"
        GlobalData.mw.mstartdate.IsEnabled = True
        GlobalData.mw.maintmenu.Visibility = System.Windows.Visibility.Visible
        GlobalData.mw.menutemplateused.Focus()
        GlobalData.mw.mnumberofpeople.Text = My.Settings.defpeopleserved
        GlobalData.mw.mmenugb.Visibility = System.Windows.Visibility.Collapsed
        GlobalData.mw.menutemplateused.ItemsSource = mwTemplates.templatelist
        GlobalData.datahaschanged = False

        'turn image to full opaque to display main body of window
        GlobalData.mw.maintmenu.Background.Opacity = GlobalData.bgimageopacity
        GlobalData.mw.AppBodyGrid.Background.Opacity = 0
        GlobalData.appbodyopen = True
        Return True
    End Function

    ''' <summary>
    ''' Validates the header fields, then creates the rows of a new menu from the selected template:
    ''' one date row per template day, meal and recipe rows copied as they stand, and category rows
    ''' filled by ChooseRecipe. Date rows are then added until numberofdays is reached, and the
    ''' header fields are locked so the start date can no longer change.
    ''' </summary>
    Public Function BuildMenu() As Boolean

        BuildMenu = False
        Dim numberofmeals As Integer = 0
        Dim datapopulated As Integer = 0

        GlobalData.mw.messages.Text = ""
        bm.dbmenulist = New List(Of DBMenuRec)
        bm.chosenrecipes = New List(Of mwMenus.chosenrecipe)

        If Not IsNumeric(GlobalData.mw.mnumberofpeople.Text) Then
            GlobalData.mw.messages.Text = "Number of people served should be a number"
            Beep()
            Exit Function
        Else
            ' Only 0 and values above 100 are rejected here.
            Select Case CInt(GlobalData.mw.mnumberofpeople.Text)
                Case 0, Is > 100
                    GlobalData.mw.messages.Text = "Number of people served should be between 0 and 100"
                    Beep()
                    Exit Function
            End Select
        End If
        If IsDate(GlobalData.mw.mstartdate.Text) Then
            newdate = CDate(GlobalData.mw.mstartdate.Text)
        Else
            GlobalData.mw.messages.Text = "Start date invalid"
            Beep()
            Exit Function
        End If

        ' VerifyMenuFields runs before the date is appended to the name below, so its duplicate
        ' check sees the name with the date added exactly once.
        If Not VerifyMenuFields() Then
            Exit Function
        End If

        GlobalData.mw.menuname.Text += " - " & newdate.ToShortDateString
        GlobalData.mw.menuname.IsEnabled = False
        GlobalData.mw.mstartdate.IsEnabled = False
        GlobalData.mw.mmenugb.Visibility = System.Windows.Visibility.Visible

        If bm.sourcetype = 0 Then
            'copy template to mt object
            mt.templateid = bm.sourceid
            ' A template whose meals cannot be read stops the build after the name and date fields
            ' have already been locked.
            If Not mt.ReadTemplateMeals Then
                Exit Function
            End If
        End If
        ' Starts one day early because each date row adds a day before using it, so the first date
        ' row shows the start date and each later one the next day.
        Dim itmdate As Date = newdate.AddDays(-1)
        bm.MenuViewlist = New ObjectModel.ObservableCollection(Of MenuView)
        bm.chosenrecipes = New List(Of mwMenus.chosenrecipe)
        For Each tm In mt.templatemeallist
            bm.MenuViewrec = New MenuView
            Select Case tm.templatetype
                Case 0        'date
                    bm.MenuViewrec.listlevel = mwMenus.levelno.lvldate
                    bm.MenuViewrec.itemid = tm.itemid - 1            'index to date items in menu record, zero based
                    itmdate = itmdate.AddDays(1)
                    bm.MenuViewrec.itemname = itmdate.ToLongDateString
                    ' Counts date rows, that is days, despite its name; the loop below uses it to
                    ' pad the menu to numberofdays.
                    numberofmeals += 1
                Case 1       'mealtype
                    bm.MenuViewrec.listlevel = mwMenus.levelno.lvlmeal
                    bm.MenuViewrec.itemid = tm.itemid
                    bm.MenuViewrec.itemname = tm.itemname
                Case 2        'recipe
                    bm.MenuViewrec.listlevel = mwMenus.levelno.lvlrecipe
                    bm.MenuViewrec.itemid = tm.itemid
                    bm.MenuViewrec.itemname = tm.itemname
                    bm.MenuViewrec.categoryid = -1
                Case 3        'category
                    bm.MenuViewrec.listlevel = mwMenus.levelno.lvlrecipe
                    Dim rn As RecipeNames
                    ' itmdate is the date of the last date row seen, so each category row is
                    ' checked against its own day, and recording the pick in chosenrecipes below
                    ' keeps the same recipe from returning within its frequency later in this
                    ' build.
                    rn = ChooseRecipe(tm.itemid, itmdate)
                    ' Filled or empty, the row carries its category, so it can be replaced from it.
                    bm.MenuViewrec.categoryid = tm.itemid
                    If rn Is Nothing Then
                        GlobalData.mw.messages.Text = "No candidate in category " & tm.itemname
                        datapopulated += 1
                        ' An empty slot gets itemid -1 and is not added to chosenrecipes.
                        bm.MenuViewrec.itemid = -1
                        bm.MenuViewrec.itemname = "No suitable recipe in category " & tm.itemname & "."
                        Beep()
                    Else
                        bm.MenuViewrec.itemid = rn.recipeid
                        bm.MenuViewrec.itemname = rn.recipename
                        Dim CRec As New mwMenus.chosenrecipe
                        CRec.recipeid = rn.recipeid
                        CRec.datelastused = itmdate
                        bm.chosenrecipes.Add(CRec)
                    End If
            End Select
            bm.MenuViewlist.Add(bm.MenuViewrec)
        Next
        'loop to end of noofdays
        While numberofmeals < bm.numberofdays
            bm.MenuViewrec = New MenuView
            bm.MenuViewrec.listlevel = mwMenus.levelno.lvldate
            bm.MenuViewrec.itemid = numberofmeals

            numberofmeals += 1
            itmdate = itmdate.AddDays(1)
            bm.MenuViewrec.itemname = itmdate.ToLongDateString
            bm.MenuViewlist.Add(bm.MenuViewrec)
        End While
        GlobalData.mw.menulb.ItemsSource = Nothing
        ' WPF refuses to clear Items while an ItemsSource is set, so the source is detached first,
        ' then the items are cleared and the new rows are bound.
        GlobalData.mw.menulb.Items.Clear()
        GlobalData.mw.menulb.ItemsSource = bm.MenuViewlist
        GlobalData.mw.menutemplateused.IsEnabled = False
        GlobalData.mw.buildmenu.Visibility = System.Windows.Visibility.Collapsed
        GlobalData.datahaschanged = True
    End Function

    ''' <summary>
    ''' Picks a random recipe from catid or any of its direct subcategories, one level down only. It
    ''' first keeps only recipes that are due again by their stored last-used date and are not
    ''' already placed in this menu within their frequency. If none qualifies it falls back to any
    ''' recipe in those categories, ignoring dates, and returns Nothing only when the categories
    ''' hold no recipes at all.
    ''' </summary>
    Private Function ChooseRecipe(ByRef catid As Integer, ByVal mealdate As Date) As RecipeNames
        'choose receipe from candidates base on seasons, frequency and date last used
        Dim r As New Random

        'loop thru all the recipes whose category exists in the chosen category as its parent
        '   and load into list all those recipes whose category is the recipe category or the chosen category
        '   and whose dates are within the candidates dates and
        '   who do not exist within the chosen recipe list
        '   if no eligible recipes found, load all recipes whose category is the recipe category
        Dim catids As New List(Of Integer)
        With catids
            .Add(catid)
            For Each cat In Recipes.categorieslist
                If catid = cat.parent Then      'sub category found
                    .Add(cat.categoriesid)
                End If
            Next
        End With
        candidaterecipes = New List(Of RecipeNames)
        For Each rno In RecipeNames.recipenamelist
            Dim itmfound As Boolean = False
            ' A recipe qualifies if its category matches any id in catids; every id is checked
            ' even after a match.
            For Each ctd In catids
                If ctd = rno.categoriesid Then
                    itmfound = True
                End If
            Next
            If itmfound Then
                'check if date of meal within frequency last used 
                Dim candidatefound As Boolean = False
                ' The comparison is strict: with lastused on the 1st and frequency 14 the recipe
                ' is eligible only for meals after the 15th, not on it.
                If rno.lastused.AddDays(rno.frequency) < mealdate Then  'lastused+frequency before mealdate
                    For Each chrec In bm.chosenrecipes    'validate items within list of chosen recipes
                        If rno.recipeid = chrec.recipeid Then    'recipe chosen previously
                            'if date of usage less than mealdate+frequency ignore
                            If chrec.datelastused.AddDays(rno.frequency) > mealdate Then
                                candidatefound = True
                                Exit For
                            End If
                        End If
                    Next
                    If candidatefound Then
                        'do not include this candidate in candidate list
                    Else
                        candidaterecipes.Add(rno)
                    End If
                Else
                    'do not add to candidate list
                End If
            End If
        Next

        If candidaterecipes.Count > 0 Then
            ' Next's upper bound is exclusive, so j is always a valid index into candidaterecipes.
            Dim j As Integer = r.Next(0, candidaterecipes.Count)
            ' Returns a copy tagged with the requested category, not its own subcategory, so the
            ' shared recipe list keeps its own. AddItemToMenuView copies this value into the
            ' row's categoryid.
            ChooseRecipe = GlobalCode.FindRecipeNamesRec(candidaterecipes(j).recipeid)
            ChooseRecipe.categoriesid = catid
            Return ChooseRecipe
        End If

        'if no candidates found, use search all recipes whose category = candidate category
        candidaterecipes = New List(Of RecipeNames)
        For Each rno In RecipeNames.recipenamelist
            Dim itmfound As Boolean = False
            For Each ctd In catids
                If ctd = rno.categoriesid Then
                    itmfound = True
                End If
            Next
            If itmfound Then
                candidaterecipes.Add(rno)
            End If
        Next
        If candidaterecipes.Count = 0 Then
            Return Nothing
        End If
        Dim i As Integer = r.Next(0, candidaterecipes.Count)
        ChooseRecipe = GlobalCode.FindRecipeNamesRec(candidaterecipes(i).recipeid)
        ChooseRecipe.categoriesid = catid
        Return ChooseRecipe
    End Function

    ''' <summary>
    ''' Asks about unsaved changes before hiding the panel: Cancel keeps the panel open, No discards
    ''' the changes, and Yes closes only if SaveMenu succeeds. Returns False whenever the panel
    ''' stays open.
    ''' </summary>
    Public Function CloseMenu() As Boolean
        CloseMenu = False
        GlobalData.mw.messages.Text = ""
        If GlobalData.datahaschanged Then
            Dim result As Integer = MsgBox("Menu was Changed. Do you want to save?", MsgBoxStyle.YesNoCancel, "Data was changed")
            If result = MsgBoxResult.Cancel Then
                Exit Function
            End If
            ' Yes leaves the flag to SaveMenu, so a failed save still counts as changed.
            If result = MsgBoxResult.No Then GlobalData.datahaschanged = False
            If result = MsgBoxResult.Yes AndAlso Not SaveMenu() Then
                Exit Function
            End If
        End If
        ClearMenuFields()
        GlobalData.mw.maintmenu.Visibility = System.Windows.Visibility.Hidden
        GlobalData.currentfunctionname = ""
        GlobalData.currentitemid = -1
        GlobalData.mw.AppBodyGrid.Background.Opacity = GlobalData.bgimageopacity
        GlobalData.appbodyopen = False
        Return True
    End Function

    ''' <summary>
    ''' Re-enables the header controls, blanks name, start date and days, and unbinds both lists; bm
    ''' and the number of people are left as they are.
    ''' </summary>
    Public Function ClearMenuFields() As Boolean
        ClearMenuFields = False
        GlobalData.mw.menutemplateused.IsEnabled = True
        GlobalData.mw.buildmenu.IsEnabled = True
        GlobalData.mw.menuname.IsEnabled = True
        GlobalData.mw.menuname.Text = ""
        GlobalData.mw.mstartdate.Text = ""
        GlobalData.mw.numberofdays.Text = ""
        GlobalData.mw.menutemplateused.ItemsSource = Nothing
        GlobalData.mw.menulb.ItemsSource = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Removes only the first entry with recipe id rid, so a recipe placed twice needs two calls;
    ''' returning right after RemoveAt keeps the loop from indexing past the shortened list. Returns
    ''' False when no entry matches.
    ''' </summary>
    Private Function DeleteFromChosenList(ByVal rid As Integer) As Boolean
        'delete selected recipe from chosen list 
        Dim currcrec As mwMenus.chosenrecipe

        DeleteFromChosenList = False
        For ii As Integer = 0 To bm.chosenrecipes.Count - 1
            currcrec = bm.chosenrecipes(ii)
            If currcrec.recipeid = rid Then
                bm.chosenrecipes.RemoveAt(ii)
                Return True
            End If
        Next
        Return DeleteFromChosenList
    End Function

    Public Function DeleteSelectedMenu() As Boolean

        DeleteSelectedMenu = False
        ' Works on its own menu, which holds only the id and name of the menu to delete. The
        ' menu being edited (Me.bm) stays as it was unless it is the one deleted.
        Dim bm As New mwMenus
        bm.menuid = GlobalData.currentitemid
        bm.menuname = GlobalData.currentitemname

        If MsgBox("Delete " & bm.menuname & " ?", MsgBoxStyle.YesNo, "Delete Menu") = MsgBoxResult.No Then
            GlobalData.mw.messages.Text = "Delete cancelled"
            Exit Function
        End If

        If Not bm.DeleteMenuDb Then
            GlobalData.mw.messages.Text = bm.bmmsg
            Beep()
            Exit Function
        End If

        ' Only when the deleted menu is the one open in the panel are its fields cleared.
        If bm.menuid = Me.bm.menuid Then ClearMenuFields()

        GlobalData.mw.messages.Text = "Menu successfully deleted"
        Return True
    End Function

    ''' <summary>
    ''' Deletes the selected row: a recipe row alone, or a meal row together with every recipe row
    ''' directly below it. Date rows are refused with a message, and with no selection it returns
    ''' False silently. Each removed recipe is also dropped from chosenrecipes so it no longer
    ''' blocks later category picks.
    ''' </summary>
    Public Function DeleteSelectedItem() As Boolean

        DeleteSelectedItem = False
        Dim insertatidx As Integer = GlobalData.mw.menulb.SelectedIndex

        If insertatidx = -1 Then        'not selected then quit
            Exit Function
        End If

        If bm.MenuViewlist(insertatidx).listlevel = mwMenus.levelno.lvldate Then      'cannot delete dates
            GlobalData.mw.messages.Text = "Please select a recipe or meal from the Meals list"
            Beep()
            Exit Function
        End If
        If bm.MenuViewlist(insertatidx).listlevel = mwMenus.levelno.lvlrecipe Then
            DeleteFromChosenList(bm.MenuViewlist(insertatidx).itemid)
            bm.MenuViewlist.RemoveAt(insertatidx)
        Else
            'delete meal and the recipes that follow it
            bm.MenuViewlist.RemoveAt(insertatidx)
            ' The Count test comes first so AndAlso never indexes past the end when the meal was
            ' the last block in the list.
            While insertatidx <> bm.MenuViewlist.Count AndAlso bm.MenuViewlist(insertatidx).listlevel = mwMenus.levelno.lvlrecipe
                DeleteFromChosenList(bm.MenuViewlist(insertatidx).itemid)
                bm.MenuViewlist.RemoveAt(insertatidx)
            End While
        End If
        GlobalData.datahaschanged = True
        Return True

    End Function

    ''' <summary>
    ''' Walks upward from startidx to the nearest date row and parses its displayed long date back
    ''' into a Date, so date row names must stay parseable with CDate. Returns the default Date when
    ''' no date row lies at or above startidx.
    ''' </summary>
    Public Function FindItemDate(ByVal startidx As Integer) As Date
        FindItemDate = Nothing
        For ii As Integer = startidx To 0 Step -1
            If bm.MenuViewlist(ii).listlevel = mwMenus.levelno.lvldate Then
                FindItemDate = CDate(bm.MenuViewlist(ii).itemname)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Copies the saved menu's header values into the dialog and marks it as an existing menu, so
    ''' the next save updates it; building a new menu is disabled.
    ''' </summary>
    Public Function PopulateDialogFields(ByRef selmenu As mwMenus) As Boolean
        PopulateDialogFields = False
        insertorupdate = True
        GlobalData.currentfunctionname = "menu"
        GlobalData.mw.messages.Text = ""
        GlobalData.datahaschanged = False

        GlobalData.mw.menuname.Text = selmenu.menuname
        GlobalData.mw.mstartdate.Text = selmenu.startdate
        ' ReadSelectedMenu passes bm itself, so bm.startdate here is the selected menu's start
        ' date.
        newdate = bm.startdate
        GlobalData.mw.numberofdays.Text = selmenu.numberofdays
        GlobalData.mw.mnumberofpeople.Text = selmenu.numberofpeople
        GlobalData.mw.buildmenu.IsEnabled = False


        GlobalData.mw.mmenugb.Visibility = System.Windows.Visibility.Visible
        Return True

    End Function

    ''' <summary>
    ''' For template sources only, selects the template whose id matches sourceid in the combo; if
    ''' no template matches, the combo and bm.sourceid stay unchanged.
    ''' </summary>
    Private Sub GetSelectedSource(ByVal sourceid As Integer)
        If bm.sourcetype = 0 Then
            For idx As Integer = 0 To mwTemplates.templatelist.Count - 1
                If mwTemplates.templatelist(idx).templateid = sourceid Then
                    bm.sourceid = mwTemplates.templatelist(idx).templateid
                    GlobalData.mw.menutemplateused.SelectedIndex = idx
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Saves a new menu: the header row first, then its meals, meal recipes and recipe last-used
    ''' dates, stopping at the first failure with a message. The menu id is read back by name and
    ''' start date, which VerifyMenuFields keeps unique among known menus.
    ''' </summary>
    Private Function InsertMenu() As Boolean

        InsertMenu = False
        GlobalData.mw.messages.Text = ""
        ' VerifyMenuFields also copies the dialog values into bm, which InsertMenuDb then writes.
        If Not VerifyMenuFields() Then
            Exit Function
        End If
        If bm.InsertMenuDb < 1 Then
            GlobalData.mw.messages.Text = "Database error while inserting new Menu."
            Beep()
            Exit Function
        End If

        'need to read menuid created
        Dim mcmd As New OleDbCommand("GetMenuId", conn)
        mcmd.Parameters.AddWithValue("@Menu Name", bm.menuname)
        mcmd.Parameters.AddWithValue("@Start Date", bm.startdate)
        mcmd.CommandType = CommandType.StoredProcedure
        ' Only the first row is read, so one menu per name and start date is assumed.
        rdr = mcmd.ExecuteReader

        rdr.Read()              'get menuid
        bm.menuid = CInt(rdr.Item("MenuId"))

        If Not bm.InsertMenuMeals(newdate) Then
            GlobalData.mw.messages.Text = "Database error while inserting menu meals."
            Beep()
            Exit Function
        End If
        If Not bm.InsertMealRecipes() Then
            GlobalData.mw.messages.Text = "Database error while inserting menu recipes."
            Beep()
            Exit Function
        End If
        If Not bm.UpdateRecipeLastUsed Then
            GlobalData.mw.messages.Text = "Database error while updating recipe last used date."
            Beep()
            Exit Function
        End If

        ' Adding the menu here keeps the in-memory list in step so the duplicate-name check sees
        ' it.
        mwMenus.menulist.Add(bm)        'add new mwMenus menu to mwMenus list

        GlobalData.mw.messages.Text = "New menu inserted successfully"
        GlobalData.datahaschanged = False

        Return True
    End Function

    ''' <summary>
    ''' Reacts to a template choice by copying the template's name and day count into the dialog and
    ''' making it the source of bm. The build button is shown even when no template is selected.
    ''' </summary>
    Public Function MenuTemplateChanged(ByVal sender As Object) As Boolean
        MenuTemplateChanged = False
        If readingbmenurecord Then
            Exit Function
        End If
        menutemplate = GlobalData.mw.menutemplateused.SelectedItem
        If menutemplate IsNot Nothing Then
            GlobalData.mw.menuname.Text = menutemplate.templatename
            GlobalData.mw.numberofdays.Text = menutemplate.numberofdays.ToString
            bm.sourcetype = 0            'source = template
            bm.sourceid = menutemplate.templateid
        End If
        GlobalData.mw.buildmenu.Visibility = System.Windows.Visibility.Visible
        Return True
    End Function

    ''' <summary>
    ''' Loads a saved menu for editing: works on a clone so the list entry changes only when
    ''' UpdateMenu stores bm back, fills the dialog, reads the meals from the database, rebuilds the
    ''' rows with BuildMenuList and locks the header fields.
    ''' </summary>
    Public Function ReadSelectedMenu(ByVal bmen As mwMenus) As Boolean
        ReadSelectedMenu = False
        insertorupdate = True

        GlobalData.currentfunctionname = "menu"
        GlobalData.mw.messages.Text = ""
        GlobalData.datahaschanged = False
        bm = bmen.Clone              'close mwMenus without saving to copy bmen to bm

        If Not PopulateDialogFields(bm) Then
            Exit Function
        End If
        '' load source for combo boxes
        GlobalData.mw.menutemplateused.ItemsSource = mwTemplates.templatelist            'gave source 12/8/15
        '' load source for items in recipe viewer
        If Not bm.ReadMenuMeals() Then
            GlobalData.mw.messages.Text = "Database error while reading menu meals. "
            Exit Function
        End If
        readingbmenurecord = True       '1/5/16
        GetSelectedSource(bm.sourceid)
        readingbmenurecord = False
        GlobalData.mw.menulb.ItemsSource = Nothing
        GlobalData.mw.menulb.Items.Clear()

        ' BuildMenuList turns the meals read above into rows, spanning numberofdays days from
        ' newdate.
        bm.BuildMenuList(bm.numberofdays, newdate)
        GlobalData.mw.menulb.ItemsSource = bm.MenuViewlist

        GlobalData.mw.maintmenu.Visibility = System.Windows.Visibility.Visible
        GlobalData.mw.mnumberofpeople.Focus()
        GlobalData.mw.mstartdate.IsEnabled = False
        GlobalData.mw.menuname.IsEnabled = False
        GlobalData.mw.menutemplateused.IsEnabled = False
        GlobalData.mw.buildmenu.Visibility = System.Windows.Visibility.Collapsed
        'turn image to semi opaque to fade main body of window
        GlobalData.mw.maintmenu.Background.Opacity = GlobalData.bgimageopacity
        GlobalData.mw.AppBodyGrid.Background.Opacity = 0
        GlobalData.appbodyopen = True
        Return True
    End Function

    ''' <summary>
    ''' Replaces the selected row with a meal row named after the clicked menu item; recipe rows
    ''' below it stay as they were. A row must be selected, since SelectedIndex goes straight into
    ''' RemoveAt.
    ''' </summary>
    Public Sub RenameMeal(ByVal sender As Object)

        Dim insertatidx As Integer
        insertatidx = GlobalData.mw.menulb.SelectedIndex
        Dim mv As New MenuView
        Dim mi As MenuItem = sender
        mv.itemid = GetMealTypeId(mi.Header)
        mv.itemname = mi.Header
        mv.listlevel = mwMenus.levelno.lvlmeal
        bm.MenuViewlist.RemoveAt(insertatidx)
        bm.MenuViewlist.Insert(insertatidx, mv)
    End Sub

    ''' <summary>
    ''' Inserts or updates depending on insertorupdate, then sets it so every later save of this
    ''' menu is an update.
    ''' </summary>
    Public Function SaveMenu() As Boolean
        SaveMenu = False
        GlobalData.mw.messages.Text = ""
        GlobalData.mw.messages.Focus()

        If insertorupdate = True Then           'update after read of mwMenus record or after save
            If Not UpdateMenu() Then
                Exit Function
            End If
        Else
            If Not InsertMenu() Then            'inetr after creating a new menu
                Exit Function
            End If
        End If
        insertorupdate = True
        GlobalData.datahaschanged = False
        Return True
    End Function

    ''' <summary>
    ''' Writes the header, deletes the stored meal recipes and meals, inserts them again from bm,
    ''' and updates recipe last-used dates, stopping at the first failure. On success the matching
    ''' entry in mwMenus.menulist is replaced by bm.
    ''' </summary>
    Public Function UpdateMenu() As Boolean

        UpdateMenu = False
        If Not VerifyMenuFields() Then
            Exit Function
        End If
        If Not bm.UpdateMenuDb() Then
            GlobalData.mw.messages.Text = "Database error while updating Menu."
            Beep()
            Exit Function
        End If
        If Not bm.DeleteMealRecipes Then
            GlobalData.mw.messages.Text = "Database error while deleting meal recipes"
            Beep()
            Exit Function
        End If

        If Not bm.DeleteMenuMeals() Then
            GlobalData.mw.messages.Text = "Database error while deleting menu meals"
            Beep()
            Exit Function
        End If
        If Not bm.InsertMenuMeals(newdate) Then
            GlobalData.mw.messages.Text = "Database error while inserting menu meals."
            Beep()
            Exit Function
        End If
        If Not bm.InsertMealRecipes() Then
            GlobalData.mw.messages.Text = "Database error while inserting menu recipes."
            Beep()
            Exit Function
        End If
        If Not bm.UpdateRecipeLastUsed Then
            GlobalData.mw.messages.Text = "Database error while updating recipe last used date."
            Beep()
            Exit Function
        End If

        Dim idx As Integer = 0
        ' Replacing an item changes the list under its enumerator, which would fail on the next
        ' step, so the loop exits at once after the replacement and idx tracks the position by
        ' hand.
        For Each ms As mwMenus In mwMenus.menulist
            If ms.menuid = bm.menuid Then
                mwMenus.menulist(idx) = bm
                Exit For
            End If
            idx += 1
        Next
        GlobalData.datahaschanged = False
        GlobalData.mw.messages.Text = "Menu updated successfully"
        Return True
    End Function

    ''' <summary>
    ''' Checks that days and people are numbers, copies the dialog values into bm, and rejects a
    ''' name that, with the start date appended, matches, ignoring case and outer spaces, the name
    ''' of any other menu in mwMenus.menulist. The open menu's own entry is skipped through its
    ''' menuid, so saving it again under the same name is allowed.
    ''' </summary>
    Private Function VerifyMenuFields() As Boolean
        Dim mcode As String = GlobalData.mw.menuname.Text & " - " & newdate.ToShortDateString
        VerifyMenuFields = False
        If Not IsNumeric(GlobalData.mw.numberofdays.Text) Or Not IsNumeric(GlobalData.mw.mnumberofpeople.Text) Then
            GlobalData.mw.messages.Text = "Number of days and number of people served should be numbers"
            Beep()
            Exit Function
        End If
        bm.menuname = GlobalData.mw.menuname.Text
        bm.startdate = newdate
        ' The text boxes are assigned to numeric fields through implicit conversion, which the
        ' numeric check above makes possible.
        bm.numberofdays = GlobalData.mw.numberofdays.Text
        bm.numberofpeople = GlobalData.mw.mnumberofpeople.Text

        For Each ms As mwMenus In mwMenus.menulist
            If mcode.Trim.ToLower = ms.menuname.Trim.ToLower And (bm.menuid <> ms.menuid) Then
                GlobalData.mw.messages.Text = "Menu with " & mcode & " already exists. Please choose another name or date."
                Beep()
                Exit Function
            End If
        Next

        Return True
    End Function

End Class
