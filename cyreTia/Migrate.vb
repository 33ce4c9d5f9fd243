''' <summary>
''' Brings the database schema up to the level this program expects. CheckVersion reads the stored
''' version through ReadVersion into the shared currentdbversion and compares it with the last entry
''' of the vlist table. UpgradeDb then walks vlist in order, invokes the routine of every entry
''' newer than the stored version, and finally records the newest version through UpdateVersion.
''' Each upgrade routine runs a fixed sequence of statements on conn: it names the step in curstep,
''' fills the shared sql builder and calls DoMigrateCommand, or runs cm directly for procedure
''' drops. The first failing step stops that routine and the whole upgrade. CheckVersion must run
''' before UpgradeDb, because UpgradeDb relies on the currentdbversion value it sets.
''' </summary>
Public Class Migrate
    ' Version history - reference for coding changes          .
    ' Pgm Version   Dbase Version   Modification 
    ' 4.2.8.9       2.1              Some Procedures dropped
    '                                Many Procedures changed
    ' 4.2.8.8       2.0 (1.1.1.1)    Modified Meals Dbase structure to handle
    '                                    Templates, Menus and Buffets etc.
    '                                    Changed Meal Type to table

    Public Shared currentdbversion As Single
    ''' <summary>
    ''' Text taken from versioninfo when CheckVersion runs; nothing else in this class reads it. The
    ''' shared currentdbversion beside it holds the version read from the database, and UpgradeDb
    ''' advances it after a successful upgrade.
    ''' </summary>
    Public Shared pgmversion As String

    ''' <summary>
    ''' Statement text for DoMigrateCommand, which executes whatever the builder holds at call time.
    ''' Each step replaces it with a fresh builder before appending, so text from an earlier step
    ''' never carries into the next. The 2000 is only an initial capacity and grows for longer
    ''' statements.
    ''' </summary>
    Private sql As Text.StringBuilder
    ' command to run commands
    Private cm As OleDb.OleDbCommand
    ''' <summary>
    ''' Row count from the most recent ExecuteNonQuery, shared by DoMigrateCommand and the inline
    ''' procedure-drop steps. CheckVersion and UpdateVersion declare their own local rc, which hides
    ''' this field inside those methods.
    ''' </summary>
    Private rc As Integer

    ''' <summary>
    ''' Readable name of the step in progress, set before every statement so that both the
    ''' DoMigrateCommand message box and the Catch blocks can say which step stopped the upgrade.
    ''' </summary>
    Private curstep As String = ""

    ''' <summary>
    ''' One row of the version table: the program version string, the database version that program
    ''' needs, and the routine that converts a database to that version.
    ''' </summary>
    Private Structure mwversions
        Dim mwversion As String
        Dim databaseversion As Single
        ''' <summary>
        ''' Nothing for the base 1.0 entry; otherwise a parameterless routine that returns False as
        ''' soon as one of its steps fails.
        ''' </summary>
        Dim updatemethod As UpdateRoutine

        ''' <summary>
        ''' Fills all three fields; the vlist initializer is its only caller here.
        ''' </summary>
        Public Sub New(ByVal mwversion As String, ByVal databaseversion As Single, _
                       ByVal updatemethod As UpdateRoutine)
            Me.mwversion = mwversion
            Me.databaseversion = databaseversion
            Me.updatemethod = updatemethod
        End Sub
    End Structure

    ''' <summary>
    ''' Expected-result codes for DoMigrateCommand. With default enum numbering notzero is 0 and
    ''' zero is 1, and they are passed in as Integer.
    ''' </summary>
    Private Enum validrc
        ''' <summary>
        ''' Accepts any non-negative row count, including 0, which suits DELETE statements on tables
        ''' that may already be empty.
        ''' </summary>
        notzero
        ''' <summary>
        ''' Accepts a count of exactly 0, used for the schema and procedure statements.
        ''' </summary>
        zero
    End Enum

    ''' <summary>
    ''' Signature of an upgrade routine stored in vlist. The vlist table that follows pairs versions
    ''' 1.0, 2.0 and 2.1 with their routines; UpgradeDb walks it from first to last, so entries must
    ''' stay in ascending databaseversion order, and a new upgrade goes in as a new last entry,
    ''' which also makes it the target CheckVersion compares against.
    ''' </summary>
    Public Delegate Function UpdateRoutine() As Boolean

    ' stores table of program/database versions
    ' for auto database upgrade handling
    Private vlist() As mwversions = {New mwversions("1.0.0.0", 1.0, Nothing), _
                                     New mwversions("2.0.0.0", 2.0, AddressOf Version2pt0000), _
                                     New mwversions("2.0.0.1", 2.1, AddressOf Version2pt0001)}

    ''' <summary>
    ''' Classifies the stored database version against the newest vlist entry and returns a
    ''' migraterc code. Example with the newest entry at 2.1: a stored 2.0 gives updateneeded, 2.1
    ''' gives noupdateneeded, 2.5 gives oldprogram.
    ''' </summary>
    Public Function CheckVersion() As Integer

        ' Default result, returned only when ReadVersion yields -1, because every other branch
        ' returns directly.
        Dim rc As Integer = migraterc.dberror

        pgmversion = versioninfo.ToString
        ' -1 means ReadVersion found no row or its procedure call raised an exception.
        currentdbversion = ReadVersion()
        If currentdbversion = -1 Then
            ' no version - initial database
        Else
            ' version of database = programversion or backlevel
            If currentdbversion = vlist(vlist.Length - 1).databaseversion Then
                Return migraterc.noupdateneeded
            ElseIf currentdbversion > vlist(vlist.Length - 1).databaseversion Then
                ' cannot run pgm against higher versioned database
                Return migraterc.oldprogram
            Else
                ' Anything below the newest entry, such as 1.0 or 2.0, lands here; UpgradeDb then
                ' runs every routine whose version is above the stored one.
                Return migraterc.updateneeded
            End If
        End If
        ' Reached only in the -1 case, so the caller gets dberror rather than an update code.
        Return rc
    End Function

    ' Run the sql command
    Public Function DoMigrateCommand(ByVal validcode As Integer) As Boolean
        ' Runs the statement held in sql on conn and checks the affected-row count against
        ' validcode; the caller must fill sql and set curstep first. On an expected count it
        ' returns True. Otherwise it beeps, shows curstep in a message box and returns False.
        ' Exceptions from ExecuteNonQuery are not caught here and reach the calling routine's
        ' Catch.
        DoMigrateCommand = False
        ' A new command is built each time on the shared connection; cm is also reused by the
        ' inline procedure-drop steps.
        cm = New OleDb.OleDbCommand(sql.ToString, conn)
        rc = cm.ExecuteNonQuery
        ' Example: rc 0 with validcode 1 (zero) passes; rc 5 with validcode 1 falls through to the
        ' failure path.
        If rc = 0 And validcode = validrc.zero Then
            Return True
        ElseIf rc >= 0 And validcode = validrc.notzero Then
            Return True
        End If
        ' The failure path is shared by both codes, and the message names the step, not the SQL
        ' text.
        Console.Beep()
        MsgBox(curstep, , "DoMigrateCommand Error")
        Return False
    End Function

    ''' <summary>
    ''' Converts a database below 2.0 to the 2.0 structure in three phases. First it removes
    ''' relationships, then empties and drops the old meal and menu tables. Next it creates the
    ''' template, menu, meal and cooking-instruction tables and swaps the stored procedures. Last it
    ''' seeds MealType. Steps run strictly in sequence, and the first failure returns False.
    ''' </summary>
    Private Function Version2pt0000() As Boolean
        ' this routine is run only for databases with a version prior to 2.0.0.0
        ' and will upgrade its tables to the new structure etc

        Dim mealtypenames As String() = {"Breakfast", "Morning Tea", "Lunch", _
                                       "Afternoon Coffee", "Dinner", "Supper"}

        ' The result stays False unless the end of the Try block is reached.
        Version2pt0000 = False
        ' Any exception from a step, for example when a named constraint, table or procedure is
        ' absent, goes to the Catch, which reports curstep with the exception message.
        Try

            '****************   Phase 1   ***********************

            ' delete table relationships 
            curstep = "Drop MealsMealDishes relationship"
            ' Relationships are removed before anything else because the tables they link are
            ' dropped further down; each ALTER TABLE must report 0 rows.
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table MealDishes Drop Constraint MealsMealDishes")
            ' Every step chains through GoTo errorexit, so the first failure skips all later
            ' steps.
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop MealsMenuMeals relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table MenuMeals Drop Constraint MealsMenuMeals")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop RecipesMealDishes relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table MealDishes Drop Constraint RecipesMealDishes")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop CategoriesMealDishes relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table MealDishes Drop Constraint CategoriesMealDishes")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' 
            curstep = "Drop MenusMenuMeals relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table MenuMeals Drop Constraint MenusMenuMeals")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop BMenusBMenuMeals relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table BMenuMeals Drop Constraint BMenusBMenuMeals")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' ShoppingList is only unlinked from BMenus here; this routine neither empties nor
            ' drops it, so it survives the conversion with its rows.
            curstep = "Drop BMenusShoppingList relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table ShoppingList Drop Constraint BMenusShoppingList")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop BMenusBMealRecipes relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table BMealRecipes Drop Constraint BMenusBMealRecipes")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop RecipesBMealRecipes relationship"
            sql = New Text.StringBuilder(2000)
            sql.Append("Alter Table BMealRecipes Drop Constraint RecipesBMealRecipes")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit


            ' delete contents of Meals, Menus  tables 

            ' delete  records from Meals table
            curstep = "Delete Meals content"
            ' Deletes are checked with notzero because the tables may already be empty; any count
            ' of 0 or more passes.
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM Meals")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit
            ' delete  records from MealDishes table
            curstep = "Delete MealDishes content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM MealDishes")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit
            ' delete  records from MenuMeals table
            curstep = "Delete MenuMeals content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM MenuMeals")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit
            ' delete  records from Menus table
            curstep = "Delete Menus content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM Menus")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit

            ' delete records from BMenus table
            curstep = "Delete BMenus content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM BMenus")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit
            ' delete records from BMenuMeals table
            curstep = "Delete BMenuMeals content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM BMenuMeals")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit
            ' delete records from BMealRecipes table
            curstep = "Delete BMealRecipes content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM BMealRecipes")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit
            ' delete records from BMenuMealMethods table
            curstep = "Delete BMenuMealMethods content"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM BMenuMealMethods")
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit


            ' drop tables
            curstep = "Drop Meals table"
            ' The drops come after the deletes and must each report 0 rows. MenuMeals is dropped
            ' here and re-created further down with a different column set.
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table Meals")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop MealDishes table"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table MealDishes")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop MenuMeals table"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table MenuMeals")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop Menus"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table Menus")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop BMenus table"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table BMenus")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop BMenuMeals table"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table BMenuMeals")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            curstep = "Drop BMealRecipes table"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table BMealRecipes")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop BMenuMealMethods table"
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table BMenuMealMethods")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit


            '****************   Phase 2   ********************************

            ' create tables
            'Meal Type
            curstep = "Create MealType table"
            ' New tables are created in dependency order: MealType and mwTemplates before
            ' TemplateMeals, mwMenus before MenuMeals, and MenuMeals before MealRecipes, because
            ' each FOREIGN KEY REFERENCES clause needs its target table to exist. Counter PRIMARY
            ' KEY gives each table an auto-numbered key.
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table MealType ")
            sql.Append("(MealTypeId  Counter  PRIMARY KEY, ")
            sql.Append("MealTypeName text(50) )")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' Templates
            curstep = "Create mwTemplates table"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table mwTemplates ")
            sql.Append("(TemplateId  Counter  PRIMARY KEY, ")
            sql.Append("TemplateName text(50), ")
            sql.Append("NumberOfDays  smallint ) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' Template Meals
            curstep = "Create Template Meals table"
            ' Each row puts one category or recipe into a template slot identified by DayNo and
            ' MealNo. It references Recipes and Categories, which this routine does not create and
            ' expects to exist already.
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table TemplateMeals ")
            sql.Append("(MealId  Counter  PRIMARY KEY, ")
            sql.Append("TemplateId integer , ")
            sql.Append("DayNo smallint , ")
            sql.Append("MealNo smallint , ")
            sql.Append("MealTypeId integer, ")
            sql.Append("CategoryId integer, ")
            sql.Append("RecipeId integer, ")
            sql.Append("CONSTRAINT MealTypeTemplateMeals FOREIGN KEY (MealTypeId) REFERENCES MealType , ")
            sql.Append("CONSTRAINT mwTemplatesTemplateMeals FOREIGN KEY (TemplateId) REFERENCES mwTemplates , ")
            sql.Append("CONSTRAINT RecipesTemplateMeals FOREIGN KEY (RecipeId) REFERENCES Recipes , ")
            sql.Append("CONSTRAINT CategoriesTemplateMeals FOREIGN KEY (CategoryId) REFERENCES Categories )")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' Menus
            curstep = "Create mwMenus table"
            ' mwMenus declares no foreign key; SourceId and SourceType are plain columns with no
            ' relationship defined here.
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table mwMenus ")
            sql.Append("(MenuId  Counter  PRIMARY KEY, ")
            sql.Append("MenuName text(50), ")
            sql.Append("SourceId integer , ")
            sql.Append("SourceType smallint , ")
            sql.Append("StartDate date, ")
            sql.Append("NumberOfDays smallint, ")
            sql.Append("NumberOfPeople smallint) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' Menu Meals
            curstep = "Create MenuMeals table"
            ' Reuses the name of the table dropped in Phase 1, now keyed by MealId and linked to
            ' mwMenus.
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table MenuMeals ")
            sql.Append("(MealId  Counter  PRIMARY KEY, ")
            sql.Append("MenuId integer , ")
            sql.Append("DateOfMeal datetime , ")
            sql.Append("MealName text(50), ")
            sql.Append("CONSTRAINT mwMenusMenuMeals FOREIGN KEY (MenuId) REFERENCES mwMenus ) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' Meal Recipes
            curstep = "Create MealRecipes table"
            ' MealRecipes carries both MealId and MenuId, so the procedures below can filter by
            ' either without a join; CategoryId has no constraint.
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table MealRecipes ")
            sql.Append("(DishId  Counter  PRIMARY KEY, ")
            sql.Append("MealId integer , ")
            sql.Append("MenuId integer , ")
            sql.Append("CategoryId integer , ")
            sql.Append("RecipeId integer, ")
            sql.Append("CONSTRAINT mwMenusMealRecipes FOREIGN KEY (MenuId) REFERENCES mwMenus , ")
            sql.Append("CONSTRAINT MenuMealsMealRecipes FOREIGN KEY (MealId) REFERENCES MenuMeals , ")
            sql.Append("CONSTRAINT RecipesMealRecipes FOREIGN KEY (RecipeId) REFERENCES Recipes ) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit
            ' Cooking Instructions
            curstep = "Create CookingInstructions table"
            ' This layout of CookingInstructions is later replaced wholesale by Version2pt0001.
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table CookingInstructions ")
            sql.Append("(InstructionId  Counter  PRIMARY KEY, ")
            sql.Append("MenuMealId integer , ")
            sql.Append("ActionTime datetime , ")
            sql.Append("RecipeName text(50), ")
            sql.Append("Activity memo, ")
            sql.Append("NumberOfPeople smallint )")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            ' create / change queries

            'changed to accomodate varying no of meals per day
            curstep = "Drop tempPlural query"
            ' Procedure drops bypass DoMigrateCommand. The statement goes straight into cm, and
            ' any count other than 0 jumps to errorexit without a message box, while an exception
            ' from ExecuteNonQuery is reported by the Catch.
            cm = New OleDb.OleDbCommand("Drop Procedure tempPlural", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            ' changed from old structure to new
            curstep = "Drop InsertMeal query"
            ' Old names are dropped before new ones are created. Where a name is reused, as with
            ' InsertMenu, InsertMenuMeal, UpdateMenu, DeleteMenu, DeleteMenuMeals, GetMenuId,
            ' GetMealId and ReadMenus, the drop comes earlier than the CREATE of the new version,
            ' because a procedure name can exist only once.
            cm = New OleDb.OleDbCommand("Drop Procedure InsertMeal", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop InsertMealDish query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertMealDish", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop DeleteMeal query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteMeal", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop DeleteMealDishes query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteMealDishes", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop GetMealId query"
            cm = New OleDb.OleDbCommand("Drop Procedure GetMealId", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop ReadMealCategoryCount query"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMealCategoryCount", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop ReadMealDishes query"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMealDishes", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop UpdateCategoryIsExpanded query"
            cm = New OleDb.OleDbCommand("Drop Procedure UpdateCategoryIsExpanded", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop UpdateMeal query"
            cm = New OleDb.OleDbCommand("Drop Procedure UpdateMeal", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Drop ReadMeals query"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMeals", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit


            curstep = "Drop InsertMenu query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            ' Bracketed names that match no column, like [Template Name], become parameters of the
            ' stored query.
            curstep = "Insert InsertTemplate query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertTemplate as ")
            sql.Append("INSERT INTO mwTemplates ( TemplateName, NumberOfDays ) ")
            sql.Append("VALUES ([Template Name], [Number Of Days]) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop InsertMenuMeal query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertMenuMeal", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert InsertTemplateMeal query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertTemplateMeal as ")
            sql.Append("INSERT INTO TemplateMeals ( TemplateId, DayNo, MealNo, ")
            sql.Append("MealTypeId, CategoryId, RecipeId ) ")
            sql.Append("VALUES ([Template Id], [Day No], [Meal No], ")
            sql.Append("[Meal Type Id], [Category Id], [Recipe Id]) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop UpdateMenu query"
            cm = New OleDb.OleDbCommand("Drop Procedure UpdateMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert UpdateTemplate query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure UpdateTemplate as ")
            sql.Append("UPDATE mwTemplates SET mwTemplates.TemplateName = [Template Name], ")
            sql.Append("mwTemplates.NumberOfDays = [Number Of Days] ")
            ' Only the row whose TemplateId equals [Template Id] is updated, and both name and day
            ' count are overwritten.
            sql.Append("WHERE [mwTemplates].[TemplateId]=[Template Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Insert ReadMealTypes query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure ReadMealTypes as ")
            sql.Append("SELECT MealType.MealTypeId, MealType.MealTypeName ")
            sql.Append("FROM MealType ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Insert ReadTemplateCategoryCount query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure ReadTemplateCategoryCount as ")
            ' Counts template rows that use the given category; 0 means no template refers to it.
            sql.Append("SELECT Count(TemplateMeals.CategoryId) AS Cnt ")
            sql.Append("FROM TemplateMeals ")
            sql.Append("WHERE (((TemplateMeals.CategoryId)=[Category Id])) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop ReadMenuMeals query"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMenuMeals", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit
            curstep = "Insert ReadTemplateMeals query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure ReadTemplateMeals as ")
            sql.Append("SELECT TemplateMeals.DayNo, TemplateMeals.MealNo, TemplateMeals.MealTypeId,  ")
            sql.Append("MealType.MealTypeName, TemplateMeals.CategoryId, Categories.CategoriesName, ")
            sql.Append(" TemplateMeals.RecipeId, Recipes.RecipeName ")
            ' The nested RIGHT JOINs keep every TemplateMeals row even when its CategoryId or
            ' RecipeId has no match, returning null names for those. The INNER JOIN to MealType
            ' leaves out rows whose MealTypeId matches no meal type. Ordering by MealId returns
            ' slots in key order.
            sql.Append("FROM Recipes RIGHT JOIN (Categories RIGHT JOIN (MealType INNER JOIN ")
            sql.Append("TemplateMeals ON MealType.MealTypeId=TemplateMeals.MealTypeId) ON ")
            sql.Append("Categories.CategoriesId=TemplateMeals.CategoryId) ON  ")
            sql.Append("Recipes.RecipeId=TemplateMeals.RecipeId ")
            sql.Append("WHERE TemplateMeals.TemplateId=[Template Id] ORDER BY TemplateMeals.MealId")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop DeleteMenu query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteTemplate query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteTemplate as ")
            ' With the mwTemplatesTemplateMeals constraint in place, a template that still has
            ' TemplateMeals rows cannot be deleted, so DeleteTemplateMeals below has to run first.
            sql.Append("DELETE * FROM mwTemplates ")
            sql.Append("WHERE ((([mwTemplates].[TemplateId])=[Template Id])) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop DeleteMenuMeals query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteMenuMeals", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteTemplateMeals query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteTemplateMeals as ")
            sql.Append("DELETE * FROM TemplateMeals ")
            sql.Append("WHERE TemplateMeals.TemplateId=[Template Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  GetMenuId query"
            cm = New OleDb.OleDbCommand("Drop Procedure  GetMenuId", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert GetTemplateId query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure GetTemplateId as ")
            sql.Append("SELECT [mwTemplates].[TemplateId]  ")
            sql.Append("FROM mwTemplates ")
            ' Finds a template by name; nothing here makes TemplateName unique, so several ids may
            ' come back.
            sql.Append("WHERE mwTemplates.[TemplateName]=[Template Name] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  ReadMenus query"
            cm = New OleDb.OleDbCommand("Drop Procedure  ReadMenus", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadTemplates query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure ReadTemplates as ")
            sql.Append("SELECT mwTemplates.TemplateId, mwTemplates.TemplateName,  ")
            sql.Append("mwTemplates.NumberOfDays ")
            sql.Append("FROM mwTemplates ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  RecipeMealCount query"
            cm = New OleDb.OleDbCommand("Drop Procedure  RecipeMealCount", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert RecipeTemplateMealCount query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure RecipeTemplateMealCount as ")
            ' Number of template slots that use the recipe; RecipeMenuCount further down gives the
            ' same count for menu meals.
            sql.Append("SELECT Count(TemplateMeals.RecipeId) AS CountOfRecipes  ")
            sql.Append("FROM TemplateMeals ")
            sql.Append("WHERE TemplateMeals.RecipeId = [Recipe Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop InsertBMealRecipe query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertBMealRecipe", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert InsertMealRecipe query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertMealRecipe as ")
            ' MenuId is stored alongside MealId so DeleteMealRecipes can clear a whole menu's
            ' recipes with one MenuId filter.
            sql.Append("INSERT INTO MealRecipes (MenuId, MealId, CategoryId, RecipeId) ")
            sql.Append("VALUES ([Menu Id], [Meal Id], [Category Id], [Recipe Id]) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop InsertBMenu query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertBMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert InsertMenu query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertMenu  as ")
            sql.Append("INSERT INTO mwMenus ( MenuName, SourceId, SourceType, ")
            sql.Append("StartDate, NumberOfDays, NumberOfPeople ) ")
            sql.Append("VALUES ([Menu Name], [Source Id], [Source Type], [Start Date], ")
            sql.Append("[Number Of Days], [Number Of People]) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop InsertBMenuMeal query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertBMenuMeal", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert InsertMenuMeal query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertMenuMeal  as ")
            sql.Append("INSERT INTO MenuMeals ( MenuId, DateOfMeal, MealName ) ")
            sql.Append("VALUES ([Menu Id], [Date Of Meal], [Meal Name]) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop InsertBMenuMealMethods query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertBMenuMealMethods", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert InsertCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertCookingInstructions  as ")
            sql.Append("INSERT INTO CookingInstructions ( MenuMealId, ActionTime, ")
            sql.Append(" RecipeName, Activity, NumberOfPeople )")
            ' Parameter names need not match column names: [Activ] feeds Activity and [No Served]
            ' feeds NumberOfPeople.
            sql.Append("VALUES ([Menu Meal Id], [Action Time], ")
            sql.Append("[Recipe Name], [Activ], [No Served])")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop DeleteBMealRecipes query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteBMealRecipes", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteMealRecipes query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteMealRecipes  as ")
            sql.Append("DELETE * FROM MealRecipes ")
            sql.Append("WHERE [MealRecipes].MenuId=[Menu Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop RecipeInCookingInstructions query"
            cm = New OleDb.OleDbCommand("Drop Procedure RecipeInCookingInstructions", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert RecipeInCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure RecipeInCookingInstructions  as ")
            ' Returns each distinct meal name whose cooking instructions belong to a meal
            ' containing the recipe; an empty result means the recipe appears in no instruction
            ' set.
            sql.Append("SELECT DISTINCT MenuMeals.MealName AS MealName ")
            sql.Append("FROM (CookingInstructions INNER JOIN MealRecipes ON ")
            sql.Append("CookingInstructions.MenuMealId = MealRecipes.MealId) INNER JOIN ")
            sql.Append("MenuMeals ON CookingInstructions.MenuMealId = MenuMeals.MealId ")
            sql.Append("WHERE MealRecipes.RecipeId=[Recipe Id] ")
            sql.Append(" ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop DeleteBMenu query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteBMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteMenu query"
            sql = New Text.StringBuilder(2000)
            ' Because MealRecipes references both MenuMeals and mwMenus, and MenuMeals references
            ' mwMenus, removing a menu needs DeleteMealRecipes, then DeleteMenuMeals, then this
            ' procedure, in that order.
            sql.Append("CREATE Procedure DeleteMenu  as ")
            sql.Append("DELETE * FROM mwMenus WHERE mwMenus.MenuId=[Menu Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit


            curstep = "Drop DeleteBMenuMealMethods query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteBMenuMealMethods", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteCookingInstructions as ")
            sql.Append("DELETE CookingInstructions.* ")
            sql.Append("FROM CookingInstructions ")
            sql.Append("WHERE CookingInstructions.MenuMealId=[Menu Meal Id]")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop DeleteBMenuMealsquery"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteBMenuMeals", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit


            curstep = "Insert DeleteMenuMeals query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteMenuMeals  as ")
            sql.Append("DELETE * ")
            sql.Append("FROM MenuMeals ")
            sql.Append("WHERE MenuMeals.MenuId = [Menu Id]")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  DeleteRecipesInBMenu query"
            cm = New OleDb.OleDbCommand("Drop Procedure  DeleteRecipesInBMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteRecipesInMenu query"
            sql = New Text.StringBuilder(2000)
            ' Removes a recipe from every menu meal at once, filtering on RecipeId rather than
            ' MenuId.
            sql.Append("CREATE Procedure DeleteRecipesInMenu as ")
            sql.Append("DELETE MealRecipes.* ")
            sql.Append("FROM MealRecipes ")
            sql.Append("WHERE [MealRecipes].[RecipeId]=[Recipe Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  GetBMenuId query"
            cm = New OleDb.OleDbCommand("Drop Procedure  GetBMenuId", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert GetMenuId query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure GetMenuId as ")
            sql.Append("SELECT mwMenus.MenuId  ")
            sql.Append("FROM mwMenus ")
            ' A menu is found by name plus start date, so two menus with the same name on
            ' different dates stay distinct.
            sql.Append("WHERE mwMenus.MenuName=[Menu Name] AND mwMenus.StartDate=[Start Date] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  GetBMealId query"
            cm = New OleDb.OleDbCommand("Drop Procedure GetBMealId", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert GetMealId query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure GetMealId as ")
            sql.Append("SELECT MenuMeals.MealId AS MealId ")
            sql.Append("FROM MenuMeals ")
            sql.Append("WHERE MenuMeals.MenuId = [Menu Id] AND  ")
            sql.Append("MenuMeals.DateOfMeal = [Date Of Meal] AND ")
            sql.Append("MenuMeals.MealName = [Meal Name] ")
            ' The highest MealId comes first, so if the same menu, date and meal name exist twice,
            ' the first row read is the most recently inserted one.
            sql.Append("ORDER BY MenuMeals.MealId DESC ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit


            curstep = "Drop ReadBMenus"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadBMenus", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit


            curstep = "Insert ReadMenus query"
            sql = New Text.StringBuilder(2000)
            ' Menus come newest start date first.
            sql.Append("CREATE Procedure  ReadMenus  as ")
            sql.Append("SELECT mwMenus.MenuId, mwMenus.MenuName, ")
            sql.Append("mwMenus.SourceId, mwMenus.SourceType,  ")
            sql.Append("mwMenus.StartDate, mwMenus.NumberOfDays, ")
            sql.Append("mwMenus.NumberOfPeople FROM mwMenus ")
            sql.Append("ORDER BY mwMenus.StartDate DESC ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop ReadDBMenuRec"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadDBMenuRec", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadDBMenuRec query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadDBMenuRec  as ")
            sql.Append("SELECT MenuMeals.MenuId, MenuMeals.MealId, MenuMeals.DateOfMeal, ")
            sql.Append("MenuMeals.MealName, MealRecipes.DishId,   ")
            sql.Append("MealRecipes.CategoryId, MealRecipes.RecipeId, Recipes.RecipeName, ")
            sql.Append("mwMenus.NumberOfPeople, Recipes.HardCopyLocation ")
            ' All joins are INNER, so a meal with no MealRecipes row, or a recipe id missing from
            ' Recipes, is left out. Rows come grouped by date, then meal, then dish key.
            sql.Append("FROM Recipes INNER JOIN (mwMenus INNER JOIN (MenuMeals INNER JOIN ")
            sql.Append("MealRecipes ON MenuMeals.MealId=MealRecipes.MealId) ON ")
            sql.Append("mwMenus.MenuId=MenuMeals.MenuId) ON Recipes.RecipeId=MealRecipes.RecipeId ")
            sql.Append("WHERE MenuMeals.MenuId=[Menu Id] ")
            sql.Append("ORDER BY MenuMeals.DateOfMeal, MenuMeals.MealId, MealRecipes.DishId ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop ReadMealRecipes"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMealRecipes", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadMealRecipes query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadMealRecipes  as ")
            sql.Append("SELECT MealRecipes.RecipeId, Recipes.RecipeName, Recipes.NumberOfPeople ")
            sql.Append("FROM Recipes INNER JOIN MealRecipes ON   ")
            sql.Append("Recipes.RecipeId=MealRecipes.RecipeId ")
            sql.Append("WHERE MealRecipes.MealId=[Meal Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop ReadMealRecipeMethods"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMealRecipeMethods", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadMealRecipeMethods query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadMealRecipeMethods  as ")
            sql.Append("SELECT MealRecipes.RecipeId, Recipes.RecipeName, ")
            sql.Append("RecipeMethods.PreparationTime, RecipeMethods.MinStandingTime,  ")
            sql.Append("RecipeMethods.MaxStandingTime, RecipeMethods.MethodSequence, ")
            sql.Append("RecipeMethods.Description ")
            ' The LEFT JOIN keeps recipes that have no RecipeMethods rows, with null method
            ' columns; a recipe with three method rows yields three rows.
            sql.Append("FROM (Recipes INNER JOIN MealRecipes ON ")
            sql.Append("Recipes.RecipeId=MealRecipes.RecipeId) LEFT JOIN RecipeMethods ON ")
            sql.Append("Recipes.RecipeId=RecipeMethods.RecipeId ")
            sql.Append("WHERE MealRecipes.MealId=[Meal Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop UpdateBMenu"
            cm = New OleDb.OleDbCommand("Drop Procedure UpdateBMenu", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit


            curstep = "Insert UpdateMenu query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  UpdateMenu  as ")
            sql.Append("UPDATE mwMenus SET mwMenus.MenuName = [Menu Name], ")
            sql.Append("mwMenus.SourceId = [Source Id], mwMenus.SourceType = [Source Type], ")
            sql.Append("mwMenus.StartDate = [Start Date], ")
            sql.Append("mwMenus.NumberOfDays = [Number Of Days], ")
            sql.Append("mwMenus.NumberOfPeople = [Number Of People] ")
            sql.Append("WHERE mwMenus.MenuId=[Menu Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  ReadCIHeaders"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadCIHeaders", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadCIHeaders query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadCIHeaders  as ")
            ' DISTINCT collapses the many instruction rows of a meal into one header row per meal
            ' and head count; two different NumberOfPeople values for one meal would give two
            ' rows.
            sql.Append("SELECT DISTINCT MenuMeals.*, CookingInstructions.NumberOfPeople ")
            sql.Append("FROM CookingInstructions INNER JOIN MenuMeals ON  ")
            sql.Append("CookingInstructions.MenuMealId = MenuMeals.MealId ")
            sql.Append("ORDER BY MenuMeals.DateOfMeal DESC ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  ReadSelectedMenuMealMethods"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadSelectedMenuMealMethods", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadSelectedCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadSelectedCookingInstructions  as ")
            ' Returns the instruction rows of one menu meal in key order.
            sql.Append("SELECT CookingInstructions.* FROM CookingInstructions ")
            sql.Append("WHERE CookingInstructions.MenuMealId =[Menu Meal Id] ")
            sql.Append("ORDER BY CookingInstructions.InstructionId ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  RecipeBMenuCount"
            cm = New OleDb.OleDbCommand("Drop Procedure RecipeBMenuCount", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert RecipeMenuCount query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  RecipeMenuCount  as ")
            sql.Append("SELECT Count(MealRecipes.RecipeId) AS CountOfRecipes ")
            sql.Append("FROM MealRecipes  ")
            sql.Append("WHERE MealRecipes.RecipeId=[Recipe Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  ReadMenuShoppingListIngredients"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadMenuShoppingListIngredients", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadMenuShoppingListIngredients query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadMenuShoppingListIngredients  as ")
            ' Distinct ingredients used by any recipe in the menu, limited to those whose
            ' AppearsInShoppingList is 0; an ingredient used by three recipes appears once.
            sql.Append("SELECT DISTINCT Ingredients.* ")
            sql.Append("FROM Ingredients INNER JOIN (MealRecipes INNER JOIN RecipeIngredients ON  ")
            sql.Append("MealRecipes.RecipeId = RecipeIngredients.RecipeId) ON ")
            sql.Append("Ingredients.IngredientId = RecipeIngredients.IngredientId ")
            sql.Append("WHERE MealRecipes.MenuId=[Menu Id]  ")
            sql.Append("AND Ingredients.AppearsInShoppingList=0 ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop  ReadShoppingListIngredients"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadShoppingListIngredients", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadShoppingListIngredients query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure  ReadShoppingListIngredients  as ")
            sql.Append("SELECT Recipes.RecipeName, RecipeIngredients.Quantity, ")
            sql.Append("MeasurementUnits.MeasurementUnitName, Recipes.NumberOfPeople, ")
            sql.Append("MenuMeals.DateOfMeal ")
            ' For one menu and one ingredient, lists each recipe use with its quantity, unit and
            ' meal date. The RIGHT JOIN keeps RecipeIngredients rows with no MeasurementUnits
            ' match, giving a null unit name.
            sql.Append("FROM ((Recipes INNER JOIN MealRecipes ON Recipes.RecipeId=MealRecipes.RecipeId) ")
            sql.Append("INNER JOIN (MeasurementUnits RIGHT JOIN RecipeIngredients ON  ")
            sql.Append("MeasurementUnits.MeasurementUnitId=RecipeIngredients.MeasurementUnitId) ON ")
            sql.Append("Recipes.RecipeId=RecipeIngredients.RecipeId) INNER JOIN MenuMeals ON ")
            sql.Append("MealRecipes.MealId=MenuMeals.MealId ")
            sql.Append("WHERE MealRecipes.MenuId=[Menu Id] AND  ")
            sql.Append("RecipeIngredients.IngredientId=[Ingredient Id] ")
            sql.Append("ORDER BY MenuMeals.DateOfMeal, Recipes.RecipeName ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            '****************   Phase 3   ***********************
            ' table inserts
            curstep = "Populate MealType table"
            Dim insertstrt As String
            ' Each name is wrapped in double quotes through Chr(34), giving for example INSERT
            ' INTO MealType ( MealTypeName ) VALUES ("Lunch"); none of the names contains a quote,
            ' so the literal stays intact.
            insertstrt = "INSERT INTO MealType ( MealTypeName ) VALUES (" + Chr(34)
            ' Inserted in array order, so the Counter ids follow Breakfast, Morning Tea, Lunch,
            ' Afternoon Coffee, Dinner, Supper.
            For i As Integer = 0 To mealtypenames.GetUpperBound(0)
                cm = New OleDb.OleDbCommand(insertstrt + mealtypenames(i) + Chr(34) + ")", conn)
                rc = cm.ExecuteNonQuery
                ' Each insert must affect exactly one row; anything else jumps to errorexit
                ' without a message.
                If rc <> 1 Then GoTo errorexit
            Next


        Catch ex As Exception
            ' Reports the step name with the exception text, and the Return below makes the
            ' routine fail.
            MsgBox(curstep + " " + ex.Message)
            Console.Beep()
            Return False
        End Try
        ' Reached only when every step succeeded; the errorexit label below is entered solely
        ' through GoTo.
        Return True

errorexit:
        Return False
    End Function

    ''' <summary>
    ''' Converts a 2.0 database to 2.1. It empties and drops CookingInstructions, re-creates it
    ''' keyed by CiId with recipe and progress columns, and adds CiHeader to hold the meal, date and
    ''' head count for each instruction set. It then replaces or adds the procedures that work on
    ''' both tables. It follows the same curstep, sql, DoMigrateCommand and errorexit pattern as
    ''' Version2pt0000.
    ''' </summary>
    Private Function Version2pt0001() As Boolean
        ' this routine is run only for databases with a version < 2.0.0.1
        ' and will upgrade its tables to the new structure etc

        Version2pt0001 = False
        Try

            '****************   Phase 1   ***********************
            ' delete  records from CookingInstructions table
            curstep = "Delete cooking instructions"
            sql = New Text.StringBuilder(2000)
            sql.Append("DELETE * FROM CookingInstructions")
            ' notzero lets an already empty table pass.
            If Not DoMigrateCommand(validrc.notzero) Then GoTo errorexit

            ' drop tables
            curstep = "Drop CookingInstructions table"
            ' The table is dropped and rebuilt rather than altered; its rows were deleted just
            ' above.
            sql = New Text.StringBuilder(2000)
            sql.Append("Drop Table CookingInstructions")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            '****************   Phase 2   ********************************

            ' create tables
            curstep = "Create CookingInstructions table"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table CookingInstructions ")
            sql.Append("(InstructionId  Counter  PRIMARY KEY, ")
            ' CiId ties each instruction row to a CiHeader row, but no FOREIGN KEY is declared for
            ' it, so the database does not check the link.
            sql.Append("CiId integer, ")
            sql.Append("RecipeId integer, ")
            sql.Append("ActionTime datetime, ")
            sql.Append("Activity memo, ")
            sql.Append("CheckPoint smallint, ")
            sql.Append("Completed smallint, ")
            sql.Append("IsCurrent smallint) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Create CiHeader table"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Table CiHeader ")
            ' One header per instruction set; its Counter key CiId is the value the instruction
            ' rows carry.
            sql.Append("(CiId  Counter  PRIMARY KEY, ")
            sql.Append("CiMenuMealId integer , ")
            sql.Append("CiMealName text(50), ")
            sql.Append("CiMealDate datetime , ")
            sql.Append("CiNoServed smallint, ")
            sql.Append("CiInitialStartOption smallint) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop InsertCookingInstructions query"
            cm = New OleDb.OleDbCommand("Drop Procedure InsertCookingInstructions", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert InsertCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertCookingInstructions as ")
            sql.Append("INSERT INTO CookingInstructions ( CiId, RecipeId, ActionTime, ")
            sql.Append("Activity, CheckPoint, Completed, IsCurrent ) ")
            sql.Append("VALUES ([Ci Id], [Recipe Id], [Action Time], ")
            sql.Append("[Activ], [Check Point], [Compl], [Curr])")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            ' A new procedure, so it is created without a preceding drop.
            curstep = "Insert InsertCiHeader query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure InsertCiHeader as ")
            sql.Append("INSERT INTO CiHeader ( CiMenuMealId, ")
            sql.Append("CiMealName, CiMealDate, CiNoServed, CiInitialStartOption ) ")
            sql.Append("Values ( [Ci Menu Meal Id], [Ci Meal Name], ")
            sql.Append("[Ci Meal Date], [Ci No Served], [Ci Initial Start Option]) ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Insert GetCiId query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure GetCiId as ")
            sql.Append("SELECT CiHeader.CiId ")
            sql.Append("FROM CiHeader ")
            sql.Append("WHERE CiHeader.CiMealName=[Ci Meal Name] AND ")
            sql.Append("CiHeader.CiMenuMealId=[Ci Menu Meal Id] ")
            ' Highest CiId first, so among headers with the same meal name and menu meal the most
            ' recently inserted one is read first.
            sql.Append("ORDER BY CiHeader.CiId DESC ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit


            curstep = "Drop ReadCIHeaders query"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadCIHeaders", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadCIHeaders query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure ReadCIHeaders as ")
            ' Headers come newest meal date first.
            sql.Append("SELECT *  FROM CiHeader ")
            sql.Append("ORDER BY CiHeader.CiMealDate DESC ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Insert UpdateCIHeader query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure UpdateCIHeader as ")
            ' Only the initial start option of a header can be changed through this procedure.
            sql.Append("UPDATE CiHeader SET CiHeader.CiInitialStartOption ")
            sql.Append(" = [Ci Initial Start Option] ")
            sql.Append("WHERE CiHeader.CiId=[Ci Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop DeleteCookingInstructions query"
            cm = New OleDb.OleDbCommand("Drop Procedure DeleteCookingInstructions", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert DeleteCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteCookingInstructions as ")
            ' Deletes instructions by CiId; DeleteCi below removes the header itself, and with no
            ' constraint between the two tables either can run first.
            sql.Append("DELETE * FROM CookingInstructions ")
            sql.Append("WHERE CookingInstructions.CiId=[Ci Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Insert DeleteCi query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure DeleteCi as ")
            sql.Append("DELETE * FROM CiHeader ")
            sql.Append("WHERE CiHeader.CiId=[Ci Id] ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop ReadSelectedCookingInstructions query"
            cm = New OleDb.OleDbCommand("Drop Procedure ReadSelectedCookingInstructions", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert ReadSelectedCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure ReadSelectedCookingInstructions as ")
            sql.Append("SELECT CookingInstructions.*, Recipes.RecipeName ")
            ' The LEFT JOIN keeps instruction rows whose RecipeId matches no recipe, with a null
            ' RecipeName.
            sql.Append("FROM CookingInstructions LEFT JOIN Recipes ON ")
            sql.Append("CookingInstructions.RecipeId=Recipes.RecipeId ")
            sql.Append("WHERE CookingInstructions.CiId=[Ci Id] ")
            sql.Append("ORDER BY CookingInstructions.InstructionId ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

            curstep = "Drop RecipeInCookingInstructions query"
            cm = New OleDb.OleDbCommand("Drop Procedure RecipeInCookingInstructions", conn)
            rc = cm.ExecuteNonQuery
            If rc <> 0 Then GoTo errorexit

            curstep = "Insert RecipeInCookingInstructions query"
            sql = New Text.StringBuilder(2000)
            sql.Append("CREATE Procedure RecipeInCookingInstructions as ")
            ' Counts instruction sets, not rows: the inner SELECT DISTINCT lists each CiId using
            ' the recipe once. Example: a recipe in 3 instruction rows spread over 2 headers gives
            ' RcpCnt 2; an unused recipe gives 0.
            sql.Append("SELECT Count(CiId) AS RcpCnt ")
            sql.Append("FROM (SELECT DISTINCT CookingInstructions.CiId FROM ")
            sql.Append("CookingInstructions WHERE  ")
            sql.Append("CookingInstructions.RecipeId=[Recipe Id])  AS CiId ")
            If Not DoMigrateCommand(validrc.zero) Then GoTo errorexit

        Catch ex As Exception
            MsgBox(curstep + " " + ex.Message)
            Console.Beep()
            Return False
        End Try
        ' Success return; errorexit below is reached only through GoTo.
        Return True
errorexit:
        Return False
    End Function

    ''' <summary>
    ''' Applies every upgrade routine newer than currentdbversion, then stores the newest table
    ''' version. Example: a stored 1.0 runs Version2pt0000, then Version2pt0001, and writes 2.1; a
    ''' stored 2.0 runs only Version2pt0001. It returns False as soon as a routine fails, before the
    ''' stored version is touched, so CheckVersion keeps reporting the old version.
    ''' </summary>
    Public Function UpgradeDb() As Boolean

        ' assume end of upgrade routines....
        Dim uptodate As Integer

        ' Default result for the early exits below.
        UpgradeDb = False
        ' Ascending walk, because each routine expects the structure the previous one left behind.
        For uptodate = 0 To vlist.Length - 1
            If vlist(uptodate).databaseversion > currentdbversion Then
                ' Exit Function returns the False set above.
                If Not vlist(uptodate).updatemethod() Then Exit Function
            End If
        Next

        ' The Then branch is empty, so a failed version write falls through to errorreturn and
        ' returns False.
        If Not UpdateVersion(vlist(vlist.Length - 1).databaseversion) Then
        Else
            ' The shared value is advanced only after the write succeeded.
            currentdbversion = vlist(vlist.Length - 1).databaseversion
            Return True
        End If
errorreturn:
        Return UpgradeDb
    End Function

    ' read database version control if it exists

    Private Function ReadVersion() As Single
        ' Reads CurrentVersion from the first row returned by the ReadDatabaseVersion stored
        ' procedure and returns it as a Single. It returns -1 when there is no row or any
        ' exception occurs, and the exception itself is swallowed.
        Dim cmrv As OleDb.OleDbCommand

        ReadVersion = -1

        cmrv = New OleDb.OleDbCommand("ReadDatabaseVersion", conn)
        cmrv.CommandType = CommandType.StoredProcedure
        Try
            ' Only the first row is read; Exit Try on an empty result skips to the close with the
            ' -1 default kept.
            rdr = cmrv.ExecuteReader
            ' should return one record only

            If Not rdr.Read Then Exit Try
            ' assume a record has been found 
            ReadVersion = CSng(rdr("CurrentVersion"))
        Catch ex As Exception

        End Try
        ' Closes the reader whether or not a row was found.
        If Not rdr Is Nothing Then rdr.Close()

        Exit Function

    End Function

    ''' <summary>
    ''' Writes versionno through the UpdateDatabaseVersion stored procedure. It returns True if the
    ''' call completed and False if it raised an exception; the affected-row count is not checked.
    ''' </summary>
    Private Function UpdateVersion(ByVal versionno As Single) As Boolean

        Dim cmuv As OleDb.OleDbCommand
        Dim rc As Integer

        UpdateVersion = False

        cmuv = New OleDb.OleDbCommand("UpdateDatabaseVersion", conn)
        cmuv.CommandType = CommandType.StoredProcedure

        ' The value is passed as text, so 2.1 becomes "2.1"; OleDb matches parameters by position,
        ' so the name given here need not match the procedure's own.
        cmuv.Parameters.AddWithValue("@Current Version", versionno.ToString)

        Try
            rc = cmuv.ExecuteNonQuery
        Catch ex As Exception
            Exit Function
        End Try

        Return True

    End Function

End Class
