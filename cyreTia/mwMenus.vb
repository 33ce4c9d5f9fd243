' Loads, builds, saves and deletes meal-plan menus held in an OleDb database through stored
' procedures, and flattens one menu's stored rows into a three-level list of date, meal and recipe
' entries for a tree view. ReadMenus fills the shared menulist. For one menu, ReadMenuMeals fills
' dbmenulist and BuildMenuList turns it into MenuViewlist and chosenrecipes. Saving walks
' MenuViewlist in order: InsertMenuMeals writes meals and stores their new ids in the meal
' entries, which InsertMealRecipes then reads, so it must run after. The plain record classes
' carry rows between the reader and the list, and CompareMethodTimes orders method steps by serve
' time.
Option Strict On
Imports System.Collections.ObjectModel
Imports System.Data.OleDb
Public Class mwMenus
    Implements ICloneable

    ''' <summary>
    ''' Depth of an entry in MenuViewlist. These numeric values are what MenuView.listlevel holds,
    ''' and each save method switches on them.
    ''' </summary>
    Enum levelno
        lvldate = 0
        lvlmeal = 1
        lvlrecipe = 2
    End Enum
    ''' <summary>
    ''' Pairs a recipe placed on the menu with the date of the meal it sits under. Because this is a
    ''' structure, changing a copy taken from chosenrecipes does not change the list entry.
    ''' </summary>
    Structure chosenrecipe
        Dim recipeid As Integer
        Dim datelastused As Date
    End Structure
    Public mtv As DBMenuRec

    ''' <summary>
    ''' Shared by all instances. ReadMenus replaces it with a new collection on each call, and
    ''' DeleteMenuDb removes the deleted menu from it.
    ''' </summary>
    Public Shared menulist As ObservableCollection(Of mwMenus)
    ''' <summary>
    ''' Flat tree for one menu in display order, where each date entry is followed by its meals and
    ''' each meal by its recipes. The save methods rely on this order to know which date and meal a
    ''' recipe belongs to.
    ''' </summary>
    Public MenuViewlist As ObservableCollection(Of MenuView)
    Public mealnames As ObservableCollection(Of MealRecipeMethod)
    Public MenuViewrec As MenuView
    ''' <summary>
    ''' Filled by ReadMenuMeals in the order the stored procedure returns rows, and emptied by
    ''' BuildMenuList.
    ''' </summary>
    Public dbmenulist As List(Of DBMenuRec)
    Public chosenrecipes As List(Of chosenrecipe)
    Public mealid As String
    ''' <summary>
    ''' Error text from DeleteMenuDb. It stays empty when the failure is in the final DeleteMenu
    ''' step.
    ''' </summary>
    Public bmmsg As String
    Private _menuid As Integer
    Private _menuname As String
    Private _sourceid As Integer
    Private _sourcetype As Integer
    Private _startdate As Date
    Private _numberofdays As Integer
    Private _numberofpeople As Integer

    Public Property menuid() As Integer
        Get
            Return Me._menuid
        End Get
        Set(ByVal value As Integer)
            Me._menuid = value
        End Set
    End Property
    Public Property menuname() As String
        Get
            Return Me._menuname
        End Get
        Set(ByVal value As String)
            Me._menuname = value
        End Set
    End Property
    Public Property sourceid() As Integer
        Get
            Return Me._sourceid
        End Get
        Set(ByVal value As Integer)
            Me._sourceid = value
        End Set
    End Property
    Public Property sourcetype() As Integer
        Get
            Return Me._sourcetype
        End Get
        Set(ByVal value As Integer)
            Me._sourcetype = value
        End Set
    End Property
    Public Property startdate() As Date
        Get
            Return Me._startdate
        End Get
        Set(ByVal value As Date)
            Me._startdate = value
        End Set
    End Property
    Public Property numberofdays() As Integer
        Get
            Return Me._numberofdays
        End Get
        Set(ByVal value As Integer)
            Me._numberofdays = value
        End Set
    End Property
    Public Property numberofpeople() As Integer
        Get
            Return Me._numberofpeople
        End Get
        Set(ByVal value As Integer)
            Me._numberofpeople = value
        End Set
    End Property

    ''' <summary>
    ''' Turns the rows in dbmenulist into MenuViewlist, so ReadMenuMeals must have run first. The
    ''' rows must come grouped by date and then by meal, because a new date or meal entry is emitted
    ''' only when the value changes from the previous row. Counter i numbers date entries from 0 and
    ''' also counts days, which lets the final loop pad out to nodays. The result flag is False on
    ''' every path.
    ''' </summary>
    Function BuildMenuList(nodays As Integer,
                     ByVal newdate As Date) As Boolean
        Dim recedit As Boolean = False
        ' Starting one day early lets the first loop emit an entry for newdate itself.
        Dim tempdate = newdate.AddDays(-1)
        Dim tempmealid = -1
        MenuViewlist = New ObservableCollection(Of MenuView)
        chosenrecipes = New List(Of chosenrecipe)
        Dim i As Integer = 0

        For Each item In dbmenulist

            If item.dateofmeal <> tempdate Then
                ' Emits a date entry for every day up to the row's date, including days with no
                ' meals. For example, if newdate is day 1 and the first row falls on day 3,
                ' tempdate starts at day 0 and the loop adds day 1, day 2 and day 3 with itemid 0,
                ' 1 and 2.
                While item.dateofmeal > tempdate
                    MenuViewrec = New MenuView
                    MenuViewrec.listlevel = mwMenus.levelno.lvldate
                    MenuViewrec.itemid = i
                    i += 1
                    tempdate = tempdate.AddDays(1)
                    MenuViewrec.itemname = tempdate.ToLongDateString
                    MenuViewlist.Add(MenuViewrec)
                End While
                ' Resetting tempmealid gives the first meal of a new day its own meal entry, even
                ' when its id matches the previous day's last meal.
                tempdate = item.dateofmeal
                tempmealid = -1
            End If

            ' Meal entries carry the database meal id in itemid, and recipe entries below them
            ' carry the recipe id.
            If tempmealid <> item.mealid Then
                MenuViewrec = New MenuView
                MenuViewrec.listlevel = mwMenus.levelno.lvlmeal
                MenuViewrec.itemname = item.mealname
                MenuViewrec.itemid = item.mealid
                tempmealid = item.mealid
                MenuViewlist.Add(MenuViewrec)
            End If

            MenuViewrec = New MenuView
            MenuViewrec.listlevel = mwMenus.levelno.lvlrecipe
            MenuViewrec.itemid = item.recipeid
            MenuViewrec.itemname = item.recipename
            MenuViewrec.categoryid = item.categoryid
            MenuViewrec.hardcopylocation = item.hardcopylocation
            MenuViewlist.Add(MenuViewrec)
            Dim chosen As New chosenrecipe
            chosen.recipeid = item.recipeid
            chosen.datelastused = item.dateofmeal
            chosenrecipes.Add(chosen)
        Next

        ' Pads with empty days so the list shows nodays dates. For example, nodays 7 with rows
        ' covering only days 1 to 3 leaves i at 3, so four more date entries follow. If the rows
        ' already span nodays or more, nothing is added.
        While i < nodays
            MenuViewrec = New MenuView
            MenuViewrec.listlevel = mwMenus.levelno.lvldate
            MenuViewrec.itemid = i
            i += 1
            tempdate = tempdate.AddDays(1)
            MenuViewrec.itemname = tempdate.ToLongDateString
            MenuViewlist.Add(MenuViewrec)
        End While
        ' The rows are consumed here, so calling BuildMenuList again without ReadMenuMeals yields
        ' only date entries.
        dbmenulist.Clear()
        Return recedit
    End Function
    ''' <summary>
    ''' MemberwiseClone is shallow, so a clone shares the same collections and lists as the
    ''' original.
    ''' </summary>
    Function Clone() As Object Implements ICloneable.Clone
        Clone = MemberwiseClone()
    End Function

    ''' <summary>
    ''' Succeeds when the command returns 0 or more, so a menu with no recipe rows still passes this
    ''' step.
    ''' </summary>
    Function DeleteMealRecipes() As Boolean
        Dim deletecmd As OleDbCommand
        Dim rwcnt As Integer
        Dim delrec = False
        deletecmd = New OleDbCommand("DeleteMealRecipes", conn)
        ' OleDb binds parameters by position, so the order of the AddWithValue calls must match
        ' the stored procedure's parameter order. The names serve only as labels.
        deletecmd.Parameters.AddWithValue("@Menu Id", Me.menuid.ToString)
        deletecmd.CommandType = CommandType.StoredProcedure
        rwcnt = deletecmd.ExecuteNonQuery()
        If rwcnt > -1 Then
            Return True
        End If

        Return delrec
    End Function
    ''' <summary>
    ''' Unlike the two child deletes, this step needs exactly one affected row.
    ''' </summary>
    Function DeleteMenu() As Boolean
        Dim deletecmd As OleDbCommand
        Dim rwcnt As Integer
        Dim delrec = False
        deletecmd = New OleDbCommand("DeleteMenu", conn)
        deletecmd.Parameters.AddWithValue("@Menu Id", Me.menuid.ToString)
        deletecmd.CommandType = CommandType.StoredProcedure
        rwcnt = deletecmd.ExecuteNonQuery()
        If rwcnt = 1 Then
            Return True
        End If
        Return delrec
    End Function
    ''' <summary>
    ''' Deletes the menu's recipe rows, then its meals, then the menu row, and on success drops the
    ''' menu from menulist. Each Exit Function returns False, the Boolean default. No transaction
    ''' wraps the three commands, so a failure in a later step leaves the earlier deletions in
    ''' place.
    ''' </summary>
    Function DeleteMenuDb() As Boolean
        bmmsg = ""
        If Not Me.DeleteMealRecipes() Then
            bmmsg = "Database error while deleting meal recipes"
            Exit Function
        End If
        If Not Me.DeleteMenuMeals() Then
            bmmsg = "Database error while deleting meals."
            Exit Function
        End If

        If Not Me.DeleteMenu() Then
            Exit Function
        End If
        Dim i As Integer = 0
        ' Removing the menu ends the loop at once, so For Each never continues over a changed
        ' collection. Only the first menu with a matching id is removed.
        For Each menu In menulist
            If menu.menuid = Me.menuid Then
                menulist.Remove(menulist.Item(i))
                Exit For
            End If
            i += 1
        Next
        Return True
    End Function
    Function DeleteMenuMeals() As Boolean
        Dim deletecmd As OleDbCommand
        Dim delete As Integer
        Dim delrec = False
        deletecmd = New OleDbCommand("DeleteMenuMeals", conn)
        deletecmd.Parameters.AddWithValue("@Menu Id", Me.menuid.ToString)
        deletecmd.CommandType = CommandType.StoredProcedure
        delete = deletecmd.ExecuteNonQuery()
        If delete > -1 Then
            Return True
        End If

        Return delrec
    End Function
    ''' <summary>
    ''' Writes one row for each recipe entry, using the meal id from the nearest meal entry above
    ''' it. InsertMenuMeals must run first so those meal entries hold database ids. Because mealint
    ''' starts at 0, a recipe entry that comes before any meal entry is saved with meal id 0.
    ''' </summary>
    Function InsertMealRecipes() As Boolean
        Dim datetext As Date
        Dim mealint As Integer
        Dim insert As Integer
        Dim addrec As OleDbCommand
        mealint = 0
        For Each menuitem In MenuViewlist
            Select Case menuitem.listlevel
                Case mwMenus.levelno.lvldate
                    datetext = CDate(menuitem.itemname)
                Case mwMenus.levelno.lvlmeal
                    mealint = menuitem.itemid
                Case mwMenus.levelno.lvlrecipe
                    If menuitem.itemid = -1 Then Continue For
                    addrec = New OleDbCommand("InsertMealRecipe", conn)
                    addrec.CommandType = CommandType.StoredProcedure
                    addrec.Parameters.AddWithValue("@Menu Id", menuid)
                    addrec.Parameters.AddWithValue("@Meal Id", mealint)
                    addrec.Parameters.AddWithValue("@Category Id", menuitem.categoryid)
                    addrec.Parameters.AddWithValue("@Recipe Id", menuitem.itemid)
                    insert = addrec.ExecuteNonQuery
                    ' The first insert that does not affect exactly one row ends the method with
                    ' False, and the rows written before it stay in the database.
                    If insert <> 1 Then
                        Exit Function
                    End If
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' Inserts a meal row for each meal entry under the date of the date entry above it. It then
    ''' reads the new meal id back and writes it into that entry's itemid, replacing the id set by
    ''' BuildMenuList. newdate is used only if a meal entry comes before any date entry.
    ''' </summary>
    Function InsertMenuMeals(ByVal newdate As Date) As Boolean
        Dim tempdate = newdate.AddDays(-1)
        For Each menuitem In MenuViewlist
            Select Case menuitem.listlevel
                Case mwMenus.levelno.lvldate
                    ' CDate parses back the ToLongDateString text written by BuildMenuList, so
                    ' both must run under the same culture settings.
                    tempdate = CDate(menuitem.itemname)
                Case mwMenus.levelno.lvlmeal
                    Dim addmenumeal As OleDbCommand
                    Dim insert As Integer
                    addmenumeal = New OleDbCommand("InsertMenuMeal", conn)
                    addmenumeal.CommandType = CommandType.StoredProcedure
                    addmenumeal.Parameters.AddWithValue("@Menu Id", menuid)
                    addmenumeal.Parameters.AddWithValue("@Date Of Meal", tempdate)
                    addmenumeal.Parameters.AddWithValue("@Meal Name", menuitem.itemname)
                    insert = addmenumeal.ExecuteNonQuery
                    If insert <> 1 Then
                        Exit Function
                    End If
                    ' The new id is looked up by menu id, date and meal name. If two meals on one
                    ' day share a name, the first row the procedure returns is used.
                    Dim readmealid As OleDbCommand
                    readmealid = New OleDbCommand("GetMealId", conn)
                    readmealid.Parameters.AddWithValue("@Menu Id", menuid)
                    readmealid.Parameters.AddWithValue("@Date Of Meal", tempdate)
                    readmealid.Parameters.AddWithValue("@Meal Name", menuitem.itemname)
                    readmealid.CommandType = CommandType.StoredProcedure
                    rdr = readmealid.ExecuteReader
                    rdr.Read()
                    menuitem.itemid = CInt(rdr("MealId"))
                    rdr.Close()
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns the affected-row count, or -1 when the command throws. The new menu's id is not read
    ''' back, so menuid is left unchanged.
    ''' </summary>
    Function InsertMenuDb() As Integer
        Dim menucd As New OleDbCommand("InsertMenu", conn)
        menucd.CommandType = CommandType.StoredProcedure
        Dim insert As Integer = -1
        menucd.Parameters.AddWithValue("@Menu Name", menuname)
        menucd.Parameters.AddWithValue("@Source Id", sourceid)
        menucd.Parameters.AddWithValue("@Source Type", sourcetype)
        menucd.Parameters.AddWithValue("@Start Date", startdate)
        menucd.Parameters.AddWithValue("@Number Of Days", numberofdays)
        menucd.Parameters.AddWithValue("@Number Of People", numberofpeople)
        Try
            insert = menucd.ExecuteNonQuery()
        Catch ex As Exception
            Return insert
        End Try
        Return insert
    End Function
    ''' <summary>
    ''' Replaces dbmenulist with this menu's stored rows. On any exception it returns False, and
    ''' dbmenulist keeps the rows read up to that point.
    ''' </summary>
    Function ReadMenuMeals() As Boolean
        Dim readrecs As OleDbCommand
        Dim newdbmenurec As DBMenuRec
        Dim menurecordexists = False
        readrecs = New OleDbCommand("ReadDBMenuRec", conn)
        dbmenulist = New List(Of DBMenuRec)
        readrecs.Parameters.AddWithValue("@Menu Id", menuid.ToString)
        readrecs.CommandType = CommandType.StoredProcedure
        Try
            rdr = readrecs.ExecuteReader


            While rdr.Read
                newdbmenurec = New DBMenuRec
                newdbmenurec.menuid = CInt(rdr("MenuId"))
                newdbmenurec.mealid = CInt(rdr("MealId"))
                newdbmenurec.dateofmeal = CDate(rdr("DateOfMeal"))
                newdbmenurec.mealname = CStr(rdr("MealName"))
                newdbmenurec.dishid = CInt(rdr("DishId"))
                newdbmenurec.categoryid = CInt(rdr("CategoryId"))
                newdbmenurec.recipeid = CInt(rdr("RecipeId"))
                newdbmenurec.recipename = CStr(rdr("RecipeName"))
                newdbmenurec.numberofpeople = CInt(rdr("NumberOfPeople"))
                ' A null HardCopyLocation becomes an empty string, so this field is never Nothing
                ' for rows read here.
                If rdr("HardCopyLocation") IsNot System.DBNull.Value Then
                    newdbmenurec.hardcopylocation = CStr(rdr("HardCopyLocation"))
                Else
                    newdbmenurec.hardcopylocation = ""
                End If
                dbmenulist.Add(newdbmenurec)
            End While
        Catch ex As Exception
            Return menurecordexists
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The menu id is added after the values being set, and because OleDb binds by position this
    ''' order must match the procedure. The method returns True whatever row count comes back, and
    ''' False only on an exception.
    ''' </summary>
    Function UpdateMenuDb() As Boolean
        Dim insert As Integer
        Dim menucd As New OleDbCommand("UpdateMenu", conn)
        menucd.CommandType = CommandType.StoredProcedure
        Dim status = False
        menucd.Parameters.AddWithValue("@Menu Name", menuname)
        menucd.Parameters.AddWithValue("@Source Id", sourceid)
        menucd.Parameters.AddWithValue("@Source Type", sourcetype)
        menucd.Parameters.AddWithValue("@Start Date", startdate)
        menucd.Parameters.AddWithValue("@Number Of Days", numberofdays)
        menucd.Parameters.AddWithValue("@Number Of People", numberofpeople)
        menucd.Parameters.AddWithValue("@Menu Id", menuid)
        Try
            insert = menucd.ExecuteNonQuery()
        Catch ex As Exception
            Return status
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sets each chosen recipe's last-used date to the date of the date entry above it, so a recipe
    ''' under the day 3 entry gets day 3. A recipe placed on several days is updated once per
    ''' placement in list order, so its last placement is written last. The method stops with False
    ''' at the first update that does not affect exactly one row.
    ''' </summary>
    Function UpdateRecipeLastUsed() As Boolean
        Dim datetext As Date
        Dim update As Integer
        Dim recipeupdate As OleDbCommand
        For Each menuitem In MenuViewlist
            Select Case menuitem.listlevel
                Case mwMenus.levelno.lvldate
                    datetext = CDate(menuitem.itemname)
                Case mwMenus.levelno.lvlrecipe
                    If menuitem.itemid = -1 Then Continue For
                    recipeupdate = New OleDbCommand("UpdateRecipeLastUsed", conn)
                    recipeupdate.CommandType = CommandType.StoredProcedure
                    recipeupdate.Parameters.AddWithValue("@Last Used", datetext)
                    recipeupdate.Parameters.AddWithValue("@Recipe Id", menuitem.itemid)
                    update = recipeupdate.ExecuteNonQuery
                    If update <> 1 Then
                        Exit Function
                    End If
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' Loads every menu header into a new menulist, while meal and recipe rows are loaded per menu
    ''' by ReadMenuMeals. It returns True whenever no exception occurs, and unlike ReadMenuMeals it
    ''' does not catch exceptions, so they reach the caller.
    ''' </summary>
    Public Shared Function ReadMenus() As Boolean
        Dim readrecs As New OleDbCommand("ReadMenus", conn)
        menulist = New ObservableCollection(Of mwMenus)
        readrecs.CommandType = CommandType.StoredProcedure
        rdr = readrecs.ExecuteReader
        While rdr.Read
            Dim newmenu As New mwMenus
            newmenu.menuid = CInt(rdr("MenuId"))
            newmenu.menuname = CStr(rdr("MenuName"))
            newmenu.sourceid = CInt(rdr("SourceId"))
            newmenu.sourcetype = CInt(rdr("SourceType"))
            newmenu.startdate = CDate(rdr("StartDate"))
            newmenu.numberofdays = CInt(rdr("NumberOfDays"))
            newmenu.numberofpeople = CInt(rdr("NumberOfPeople"))
            menulist.Add(newmenu)
        End While
        Return True
    End Function

End Class
' class for storing dt table records
Public Class DBMenuRec
    Private _menuid As Integer
    Private _mealid As Integer
    Private _dateofmeal As Date
    Private _mealname As String
    Private _dishid As Integer
    Private _categoryid As Integer
    Private _recipeid As Integer
    Private _recipename As String
    Private _numberofpeople As Integer
    Private _hardcopylocation As String

    Public Property menuid() As Integer
        Get
            Return Me._menuid
        End Get
        Set(ByVal value As Integer)
            Me._menuid = value
        End Set
    End Property
    Public Property mealid() As Integer
        Get
            Return Me._mealid
        End Get
        Set(ByVal value As Integer)
            Me._mealid = value
        End Set
    End Property
    Public Property dateofmeal() As Date
        Get
            Return Me._dateofmeal
        End Get
        Set(ByVal value As Date)
            Me._dateofmeal = value
        End Set
    End Property
    Public Property mealname() As String
        Get
            Return Me._mealname
        End Get
        Set(ByVal value As String)
            Me._mealname = value
        End Set
    End Property
    Public Property dishid() As Integer
        Get
            Return Me._dishid
        End Get
        Set(ByVal value As Integer)
            Me._dishid = value
        End Set
    End Property
    Public Property categoryid() As Integer
        Get
            Return Me._categoryid
        End Get
        Set(ByVal value As Integer)
            Me._categoryid = value
        End Set
    End Property
    Public Property recipeid() As Integer
        Get
            Return Me._recipeid
        End Get
        Set(ByVal value As Integer)
            Me._recipeid = value
        End Set
    End Property

    Public Property recipename() As String
        Get
            Return Me._recipename
        End Get
        Set(ByVal value As String)
            Me._recipename = value
        End Set
    End Property

    Public Property numberofpeople() As Integer
        Get
            Return Me._numberofpeople
        End Get
        Set(ByVal value As Integer)
            Me._numberofpeople = value
        End Set
    End Property

    Public Property hardcopylocation() As String
        Get
            Return Me._hardcopylocation
        End Get
        Set(ByVal value As String)
            Me._hardcopylocation = value
        End Set
    End Property
End Class
' class used in the menu tree view
Public Class MenuView
    ''' <summary>
    ''' Holds a levelno value, which decides what itemid and itemname mean. Date entries carry a
    ''' zero-based day index and the long date text, meal entries the meal id and name, and recipe
    ''' entries the recipe id and name.
    ''' </summary>
    Private _listlevel As Integer
    Private _itemid As Integer
    Private _itemname As String
    Private _categoryid As Integer
    Private _hardcopylocation As String

    Public Property listlevel() As Integer
        Get
            Return Me._listlevel
        End Get
        Set(ByVal value As Integer)
            Me._listlevel = value
        End Set
    End Property

    Public Property itemid() As Integer
        Get
            Return Me._itemid
        End Get
        Set(ByVal value As Integer)
            Me._itemid = value
        End Set
    End Property
    Public Property itemname() As String
        Get
            Return Me._itemname
        End Get
        Set(ByVal value As String)
            Me._itemname = value
        End Set
    End Property
    Public Property categoryid() As Integer
        Get
            Return Me._categoryid
        End Get
        Set(ByVal value As Integer)
            Me._categoryid = value
        End Set
    End Property
    Public Property hardcopylocation() As String
        Get
            Return Me._hardcopylocation
        End Get
        Set(ByVal value As String)
            Me._hardcopylocation = value
        End Set
    End Property
End Class
Public Class MealRecipes
    Private _dishid As Integer
    Private _mealid As Integer
    Private _menuid As Integer
    Private _categoryid As Integer
    Private _recipeid As Integer

    Public Property dishid() As Integer
        Get
            Return Me._dishid
        End Get
        Set(ByVal value As Integer)
            Me._dishid = value
        End Set
    End Property
    Public Property mealid() As Integer
        Get
            Return Me._mealid
        End Get
        Set(ByVal value As Integer)
            Me._mealid = value
        End Set
    End Property
    Public Property menuid() As Integer
        Get
            Return Me._menuid
        End Get
        Set(ByVal value As Integer)
            Me._menuid = value
        End Set
    End Property
    Public Property categoryid() As Integer
        Get
            Return Me._categoryid
        End Get
        Set(ByVal value As Integer)
            Me._categoryid = value
        End Set
    End Property
    Public Property recipeid() As Integer
        Get
            Return Me._recipeid
        End Get
        Set(ByVal value As Integer)
            Me._recipeid = value
        End Set
    End Property
End Class
Public Class Meals
    Private _mealid As Integer
    Private _mealname As String
    Private _mealdate As Date

    Public Property mealid() As Integer
        Get
            Return Me._mealid
        End Get
        Set(ByVal value As Integer)
            Me._mealid = value
        End Set
    End Property
    Public Property mealname() As String
        Get
            Return Me._mealname
        End Get
        Set(ByVal value As String)
            Me._mealname = value
        End Set
    End Property
    Public Property mealdate() As Date
        Get
            Return Me._mealdate
        End Get
        Set(ByVal value As Date)
            Me._mealdate = value
        End Set
    End Property
End Class
Public Class MenuMeal
    Private _mealid As Integer
    Private _menuid As Integer
    Private _dateofmeal As Date
    Private _mealname As String
    Private _mealnoserved As Integer
    Private _mealfullname As String

    Public Property mealid() As Integer
        Get
            Return Me._mealid
        End Get
        Set(ByVal value As Integer)
            Me._mealid = value
        End Set
    End Property
    Public Property menuid() As Integer
        Get
            Return Me._menuid
        End Get
        Set(ByVal value As Integer)
            Me._menuid = value
        End Set
    End Property
    Public Property dateofmeal() As Date
        Get
            Return Me._dateofmeal
        End Get
        Set(ByVal value As Date)
            Me._dateofmeal = value
        End Set
    End Property
    Public Property mealname() As String
        Get
            Return Me._mealname
        End Get
        Set(ByVal value As String)
            Me._mealname = value
        End Set
    End Property
    Public Property mealnoserved() As Integer
        Get
            Return Me._mealnoserved
        End Get
        Set(ByVal value As Integer)
            Me._mealnoserved = value
        End Set
    End Property
    Public Property mealfullname() As String
        Get
            Return Me._mealfullname
        End Get
        Set(ByVal value As String)
            Me._mealfullname = value
        End Set
    End Property
End Class
''' <summary>
''' Orders method steps by serve time, then recipe id, then step sequence. It does this by building
''' a fixed-width digit string for each item and comparing the strings. A Nothing first item sorts
''' after the other item.
''' </summary>
Public Class CompareMethodTimes
    Implements IComparer(Of MealRecipeMethod)

    Public Function Compare(item1 As MealRecipeMethod, item2 As MealRecipeMethod) As Integer Implements System.Collections.Generic.IComparer(Of MealRecipeMethod).Compare
        If item1 Is Nothing Then
            Return 1
        End If
        ' For example, serve time 18:30:00, recipe 42 and step 7 give "183000" & "0042" & "007",
        ' which is "1830000042007". Zero padding makes string order match numeric order while
        ' recipe ids stay below 10000 and steps below 1000. Wider values lengthen the key and
        ' break that match.
        Dim i1 = Format(item1.servetime, "HHmmss") & _
                              String.Format("{0:D4}", item1.recipeid) & _
                              String.Format("{0:D3}", item1.methodsequence)
        Dim i2 = Format(item2.servetime, "HHmmss") & _
                              String.Format("{0:D4}", item2.recipeid) & _
                              String.Format("{0:D3}", item2.methodsequence)
        Return String.Compare(i1, i2)
    End Function
End Class
