' Stores meal-plan templates through OleDb stored procedures: the shared templatelist holds the
' template headers, and each instance loads, saves or deletes its own meals. ReadTemplateMeals
' flattens stored rows into templatemeallist as a sequence of Day, Meal and Recipe or Category
' entries. InsertTemplateMeals turns that sequence back into rows, deriving day and meal numbers
' from entry order, so both must agree on that layout. Depending on the method, errors surface
' through templatemsg, DbCommon.dberrormsg or uncaught exceptions.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb

Public Class mwTemplates
    'non-db fields
    Public templatemsg As String

    'db fields
    Public Shared templatelist As ObservableCollection(Of mwTemplates)
    ''' <summary>
    ''' Ordered layout: a Day entry, then for each meal a Meal entry followed by its Recipe or
    ''' Category entries. Position carries the day and meal numbering.
    ''' </summary>
    Public templatemeallist As ObservableCollection(Of TemplateMeal)
    ''' <summary>
    ''' The values 0 to 3 are stored in TemplateMeal.templatetype. Callers match the
    ''' raw numbers, so reordering these members changes their meaning.
    ''' </summary>
    Public Enum templatetype
        Day
        Meal
        Recipe
        Category
    End Enum

    ' a template record
    Public templatemealrec As New TemplateMeal

    Private _templateid As Integer
    Public Property templateid As Integer
        Get
            Return _templateid
        End Get
        Set(value As Integer)
            _templateid = value
        End Set
    End Property

    Private _templatename As String
    Public Property templatename As String
        Get
            Return _templatename
        End Get
        Set(value As String)
            _templatename = value
        End Set
    End Property

    Private _numberofdays As Integer
    Public Property numberofdays As Integer
        Get
            Return _numberofdays
        End Get
        Set(value As Integer)
            _numberofdays = value
        End Set
    End Property

    ''' <summary>
    ''' Succeeds only when exactly one row is deleted, so an unknown id returns False; database
    ''' exceptions are not caught.
    ''' </summary>
    Public Function DeleteTemplate() As Boolean

        Dim deletecmd As OleDbCommand
        Dim rtncode As Boolean = False
        deletecmd = New OleDbCommand("DeleteTemplate", DbCommon.conn)
        deletecmd.Parameters.AddWithValue("@Template Id", templateid.ToString)
        deletecmd.CommandType = CommandType.StoredProcedure
        Dim rwcnt = deletecmd.ExecuteNonQuery
        If rwcnt = 1 Then
            Return True
        Else
            Return rtncode
        End If
    End Function

    ''' <summary>
    ''' Zero deleted rows counts as success, so a template with no meals still passes; only a
    ''' negative count sets templatemsg and beeps.
    ''' </summary>
    Public Function DeleteTemplateMeals() As Boolean

        Dim deletecmd As OleDbCommand
        Dim rtncode As Boolean = False
        deletecmd = New OleDbCommand("DeleteTemplateMeals", DbCommon.conn)
        deletecmd.Parameters.AddWithValue("@Template Id", templateid.ToString)
        deletecmd.CommandType = CommandType.StoredProcedure
        Dim rwcnt = deletecmd.ExecuteNonQuery
        If rwcnt > -1 Then
            Return True
        Else
            templatemsg = "Error while deleting menu meal templates"
            Beep()
            Return rtncode
        End If
    End Function

    ''' <summary>
    ''' Writes each Recipe or Category entry as one row under template id mid, not templateid. Day
    ''' entries set the day and restart meal numbering, and each Meal entry sets the meal type and
    ''' advances the meal number. For Day 1, Meal type 2, Recipe 10, Meal type 3, Category 5, the
    ''' rows are (day 1, meal 1, type 2, recipe 10) and (day 1, meal 2, type 3, category 5).
    ''' </summary>
    Public Function InsertTemplateMeals(mid As Integer) As Boolean

        Dim daynumber As Integer = 0
        ' An item before any Meal entry is written with meal type -1 and meal number 0; an item
        ' before any Day entry gets day 0.
        Dim mealtypeid As Integer = -1
        Dim mealcounter As Integer = 0
        Dim insertcmd As OleDbCommand
        Dim rwcnt As Integer
        Dim rtncode As Boolean = False
        For Each mm As TemplateMeal In templatemeallist
            Select Case mm.templatetype
                Case templatetype.Day
                    daynumber = mm.itemid
                    mealtypeid = -1
                    mealcounter = 0
                Case templatetype.Meal
                    mealtypeid = mm.itemid
                    mealcounter += 1
                Case templatetype.Recipe, templatetype.Category
                    ' Exactly one of Category Id and Recipe Id gets a value and the other DBNull,
                    ' matching how ReadTemplateMeals tells them apart by a null CategoryId.
                    insertcmd = New OleDbCommand("InsertTemplateMeal", DbCommon.conn)
                    insertcmd.CommandType = CommandType.StoredProcedure
                    insertcmd.Parameters.AddWithValue("@Template Id", mid)
                    insertcmd.Parameters.AddWithValue("@Day No", daynumber.ToString)
                    insertcmd.Parameters.AddWithValue("@Meal No", mealcounter.ToString)
                    insertcmd.Parameters.AddWithValue("@Meal Type Id", mealtypeid.ToString)
                    If mm.templatetype = templatetype.Category Then
                        insertcmd.Parameters.AddWithValue("@Category Id", mm.itemid.ToString)
                        insertcmd.Parameters.AddWithValue("@Recipe Id", DBNull.Value)
                    Else
                        insertcmd.Parameters.AddWithValue("@Category Id", DBNull.Value)
                        insertcmd.Parameters.AddWithValue("@Recipe Id", mm.itemid.ToString)
                    End If
                    rwcnt = insertcmd.ExecuteNonQuery
                    ' The first insert that does not add exactly one row stops the loop; rows
                    ' already inserted stay, since no transaction wraps them.
                    If rwcnt <> 1 Then
                        templatemsg = "Insert template meal failed"
                        Beep()
                        rtncode = False
                        GoTo ExitPoint
                    End If
            End Select
        Next
        Return True
ExitPoint:
        Return rtncode
    End Function

    ''' <summary>
    ''' Returns the affected row count, normally 1, not the new template's id. If the insert throws,
    ''' the result stays -1 and templatemsg gets the message.
    ''' </summary>
    Public Function InsertTemplateDb() As Integer

        Dim insertcmd As OleDbCommand
        Dim rwcnt As Integer = -1
        insertcmd = New OleDbCommand("InsertTemplate", DbCommon.conn)
        InsertTemplateDb = -1
        insertcmd.CommandType = CommandType.StoredProcedure
        insertcmd.Parameters.AddWithValue("@Template Name", templatename)
        insertcmd.Parameters.AddWithValue("@Number Of Days", numberofdays)
        Try
            rwcnt = insertcmd.ExecuteNonQuery
        Catch ex As Exception
            templatemsg = "Add New Template Error" & ex.Message
        End Try

        Return rwcnt
    End Function

    ''' <summary>
    ''' Returns the Cnt column the procedure yields for cid. With several rows the last one wins,
    ''' and with none the result is 0. On an exception the reader is closed, dberrormsg gets the
    ''' message and -1 is returned.
    ''' </summary>
    Public Function ReadTemplateCategoryCount(ByRef cid As Integer) As Integer

        Dim rowcnt As Integer
        Dim selectcmd As New OleDbCommand("ReadTemplateCategoryCount", DbCommon.conn)
        ReadTemplateCategoryCount = -1
        DbCommon.dberrormsg = ""
        selectcmd.CommandType = CommandType.StoredProcedure
        selectcmd.Parameters.AddWithValue("@Category Id", cid.ToString)
        Try
            DbCommon.rdr = selectcmd.ExecuteReader
            Do While DbCommon.rdr.Read

                rowcnt = DbCommon.rdr("Cnt")
            Loop
            DbCommon.rdr.Close()
        Catch ex As Exception
            If Not DbCommon.rdr Is Nothing Then DbCommon.rdr.Close()
            DbCommon.dberrormsg = ex.Message
            Return -1
        End Try
        Return rowcnt
    End Function

    ''' <summary>
    ''' Rebuilds templatemeallist for templateid. numberofdays must be set first, because trailing
    ''' empty days are padded up to it. Rows must arrive ordered by day and meal for the headers to
    ''' come out right.
    ''' </summary>
    Public Function ReadTemplateMeals() As Boolean
        ' reads the template meal items
        Dim selectcmd As New OleDbCommand("ReadTemplateMeals", DbCommon.conn)
        ReadTemplateMeals = False
        Dim daycounter As Integer = 1
        Dim mealtypeid As Integer = -1
        Dim mealcounter As Integer = 0
        Dim mm As TemplateMeal
        Dim mealentry As TemplateMeal
        Dim daynumber As Integer
        Dim mealnumber As Integer = 0
        Dim mealtype As Integer
        Dim mealtypename As String
        templatemeallist = New ObservableCollection(Of TemplateMeal)
        selectcmd.Parameters.AddWithValue("@Template Id", templateid.ToString)
        selectcmd.CommandType = CommandType.StoredProcedure
        Try
            DbCommon.rdr = selectcmd.ExecuteReader

            Do While DbCommon.rdr.Read
                'meal day
                daynumber = DbCommon.rdr("DayNo")
                ' Emits a Day entry for every day up to this row's DayNo, so days without rows
                ' still appear. Resetting mealtypeid forces a Meal entry for the new day's first
                ' row.
                Do Until daycounter > daynumber
                    mm = New TemplateMeal
                    With mm
                        .itemid = daycounter
                        .itemname = "Day " & daycounter.ToString
                        .templatetype = templatetype.Day
                    End With
                    templatemeallist.Add(mm)
                    daycounter += 1
                    mealtypeid = -1
                Loop
                mealnumber = DbCommon.rdr("MealNo")
                mealtype = DbCommon.rdr("MealTypeId")
                mealtypename = DbCommon.rdr("MealTypeName")
                ' Starts a Meal entry when the type changes or the meal number rises. Rows (day 1,
                ' meal 1, type 2) twice, then (day 3, meal 1, type 2), give Day 1, Meal, item,
                ' item, Day 2, Day 3, Meal, item. The third row's meal number equals mealcounter,
                ' but its type differs from the reset -1.
                If mealtype <> mealtypeid Or mealnumber > mealcounter Then
                    'meal type
                    mealentry = New TemplateMeal
                    With mealentry
                        .itemid = mealtype
                        .itemname = mealtypename
                        .templatetype = templatetype.Meal
                    End With
                    templatemeallist.Add(mealentry)
                    mealtypeid = mealtype
                    mealcounter = mealnumber
                End If
                mm = New TemplateMeal
                ' A null CategoryId marks a recipe row; otherwise the category columns are used.
                If DbCommon.rdr("CategoryId") Is DBNull.Value Then
                    'meal template recipe
                    mm.itemid = DbCommon.rdr("RecipeId")
                    mm.itemname = DbCommon.rdr("RecipeName")
                    mm.templatetype = templatetype.Recipe
                Else
                    'meal template category
                    mm.itemid = DbCommon.rdr("CategoryId")
                    mm.itemname = DbCommon.rdr("CategoriesName")
                    mm.templatetype = templatetype.Category
                End If
                templatemeallist.Add(mm)
            Loop
            DbCommon.rdr.Close()
            'generate empty templatemeals
            Do Until daycounter > numberofdays
                mm = New TemplateMeal
                With mm
                    .itemid = daycounter
                    .itemname = "Day " & daycounter.ToString
                    .templatetype = templatetype.Day
                End With
                templatemeallist.Add(mm)
                daycounter += 1
            Loop
        Catch ex As Exception
            If Not DbCommon.rdr Is Nothing Then DbCommon.rdr.Close()
            templatemsg = "Error reading template meals. " & ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Replaces the shared templatelist with one new instance per row carrying id, name and day
    ''' count; no meals are loaded. Exceptions are not caught.
    ''' </summary>
    Public Function ReadTemplates() As Boolean

        Dim cmd As OleDbCommand = New OleDbCommand("ReadTemplates", DbCommon.conn)
        Dim mt As mwTemplates
        templatelist = New ObservableCollection(Of mwTemplates)
        cmd.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = cmd.ExecuteReader
        'retrieve list templates from db
        Do While DbCommon.rdr.Read
            mt = New mwTemplates
            mt.templateid = DbCommon.rdr("TemplateId")
            mt.templatename = DbCommon.rdr("TemplateName")
            mt.numberofdays = DbCommon.rdr("NumberOfDays")
            templatelist.Add(mt)
        Loop
        DbCommon.rdr.Close()
        Return True

    End Function

    ''' <summary>
    ''' Parameters bind by position, so the id comes last to match the procedure. Returns True only
    ''' when exactly one row changed; after an exception rwcnt stays 0, giving False.
    ''' </summary>
    Public Function UpdateTemplateDb() As Boolean
        Dim updatecmd As OleDbCommand
        updatecmd = New OleDbCommand("UpdateTemplate", DbCommon.conn)
        updatecmd.CommandType = CommandType.StoredProcedure
        Dim rwcnt As Integer
        updatecmd.Parameters.AddWithValue("@Template Name", templatename)
        updatecmd.Parameters.AddWithValue("@Number Of Days", numberofdays)
        updatecmd.Parameters.AddWithValue("@Template Id", templateid)
        Try
            rwcnt = updatecmd.ExecuteNonQuery
        Catch ex As Exception
            templatemsg = "Update Template Error" & ex.Message
            Beep()
        End Try

        Return rwcnt = 1
    End Function
End Class
