Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Documents
''' <summary>
''' Most methods read or write the header held in ciheaderrec, so its fields must be set before
''' calling them.
''' </summary>
Public Class CookIns

    Public Enum startopt
        off = 0
        startatselection
        startasplanned
        startnow
    End Enum
    Public Enum curropt
        notcurrent = 0
        current
    End Enum
    Public Enum doneopt
        notcompleted = 0
        completed
    End Enum
    Public Enum checkopt
        nocheckpoint = 0
        hascheckpoint
    End Enum
    Public Shared cooklist As ObjectModel.ObservableCollection(Of CiHeader) 'cooking instructions collection
    Public ciheaderrec As New CiHeader 'cooking instructions header record
    Public mealmethods As List(Of MealRecipeMethod)  'create a collection for the method of dish
    Public mealnames As ObjectModel.ObservableCollection(Of MealRecipeMethod) 'create a collection of the recipe names in a menu meal.
    Public mealmethod As MealRecipeMethod 'create an instance of a meal recipe method
    Public ciid As String
    Public cimsg As String 'error message from this class
    ''' <summary>
    ''' Appends one bold 12pt paragraph per named ingredient to flowdoc, scaled to newnoserved
    ''' diners.
    ''' </summary>
    Public Sub FormatRecipeIngredients(ByVal md As MealRecipeMethod, ByVal newnoserved As Integer, ByRef flowdoc As Documents.FlowDocument)
        Dim Quantity As Single
        Dim recipe As New Recipes 'create an instance of the Recipes class
        Dim line As Documents.Paragraph
        ' A recipe with no serving count is printed unscaled, which also avoids dividing by zero.
        If md.recipenoserved = 0 Then
            Quantity = 1
        Else
            ' VB "/" divides as floating point: 6 diners for a recipe serving 4 gives 1.5, not 1.
            Quantity = (newnoserved / md.recipenoserved)
        End If

        recipe.recipeheader = New Recipes.RecipeHead
        recipe.recipeheader.recipeid = md.recipeid
        recipe.ReadRecipeIngredients(recipe.recipeheader, recipe.recipeingredientlist)
        For Each ing As Recipes.RecipeIngredient In recipe.recipeingredientlist
            ' Rows without an ingredient name are left out entirely.
            If Not ing.ingredientname Is Nothing Then
                If Not ing.quantity = "" Then
                    Recipes.ConvertToNewQuantity(ing, Quantity)
                End If
                line = New Paragraph
                line.Margin = New Thickness(32, 0, 10, 0)

                line.FontWeight = FontWeights.Bold
                line.FontSize = 12

                ' Pieces are joined as quantity, unit, name, then ", preparation", for example "2
                ' cups flour, sifted". Empty pieces are left out.
                If Not ing.quantity = "" Then line.Inlines.Add(Trim(ing.quantity) & " ")
                If Not ing.measurementunitname = "" Then line.Inlines.Add(ing.measurementunitname & " ")

                line.Inlines.Add(ing.ingredientname)

                If Not ing.preparation = "" Then line.Inlines.Add(", " & ing.preparation)
                flowdoc.Blocks.Add(line)
            End If

        Next


    End Sub
    ''' <summary>
    ''' Needs cimealname and cimenumealid. Only the first matching row is used. If no row matches,
    ''' reading the column throws, so this returns True or throws and never returns False.
    ''' </summary>
    Public Function GetCiId() As Boolean
        'Requires meal name and menu meal id to be populated

        Dim CMD As OleDbCommand
        GetCiId = False
        CMD = New OleDbCommand("GetCiId", conn)
        CMD.Parameters.AddWithValue("@Ci Meal Name", ciheaderrec.cimealname)
        CMD.Parameters.AddWithValue("@Ci Menu Meal Id", ciheaderrec.cimenumealid)


        CMD.CommandType = CommandType.StoredProcedure
        rdr = CMD.ExecuteReader 'create a new data reader and execute the command
        rdr.Read()
        ciheaderrec.ciid = rdr.Item("CiId")
        GetCiId = True
        Return GetCiId

    End Function

    Public Shared Function CreateCookList() As Boolean
        Dim fullcommand As OleDbCommand
        CreateCookList = False
        ' The shared list is rebuilt from scratch, so earlier references keep the old contents.
        cooklist = New ObjectModel.ObservableCollection(Of CiHeader)
        fullcommand = New OleDbCommand("ReadCIHeaders", conn)
        fullcommand.CommandType = CommandType.StoredProcedure
        rdr = fullcommand.ExecuteReader

        While rdr.Read 'loop to create a collection of the current ci headers available on the database
            Dim crd As New CiHeader
            crd.ciid = rdr.Item("CiId")
            crd.cimenumealid = rdr.Item("CiMenuMealId")
            crd.cimealname = rdr.Item("CiMealName")
            crd.cimealdate = rdr.Item("CiMealDate")
            ' A header with no diner count defaults to 2.
            If rdr.Item("CiNoServed") Is DBNull.Value Then
                crd.cinoserved = 2
            Else
                crd.cinoserved = rdr.Item("CiNoServed")
            End If
            crd.ciinitialstartoption = rdr.Item("CiInitialStartOption")
            ' The short date follows the current culture, so this display text varies by machine.
            crd.cimealfullname = crd.cimealname & " - " & crd.cimealdate.ToShortDateString
            cooklist.Add(crd) 'add the record to the collecion
        End While

        CreateCookList = True
        Return CreateCookList
    End Function
    ''' <summary>
    ''' Returns True only when exactly one header row is deleted.
    ''' </summary>
    Public Function DeleteCiHeader() As Boolean
        'CREATE THE SQL COMMAND TO DELETE THE CI HEADER RECORD
        Dim CMD As OleDbCommand
        DeleteCiHeader = False
        CMD = New OleDbCommand("DeleteCi", conn)

        'add parameters to the command
        CMD.Parameters.AddWithValue("@Ci Id", ciheaderrec.ciid.ToString)
        CMD.CommandType = CommandType.StoredProcedure
        'execute the command and get the number of rows affected
        Dim RowsAffected As Integer = CMD.ExecuteNonQuery()

        'if it is affected, then we can assume it was successful and return true
        If RowsAffected = 1 Then Return True
        Return DeleteCiHeader
    End Function
    ''' <summary>
    ''' Unlike DeleteCiHeader, this returns True even when no rows are deleted, since any count of
    ''' zero or more passes.
    ''' </summary>
    Public Function DeleteCookingInstructions() As Boolean
        'CREATE THE SQL COMMAND TO DELETE THE COOKING INSTRUCTIONS RECORDS
        Dim CMD As OleDbCommand
        DeleteCookingInstructions = False
        CMD = New OleDbCommand("DeleteCookingInstructions", conn)
        'add parameters to the command
        CMD.Parameters.AddWithValue("@Ci Id", ciheaderrec.ciid.ToString)
        CMD.CommandType = CommandType.StoredProcedure
        'execute the command and get the number of rows affected
        Dim RowsAffected As Integer = CMD.ExecuteNonQuery()
        'assume it is affected, then we can assume it was successful and return true
        If RowsAffected > -1 Then Return True
        Return DeleteCookingInstructions
    End Function

    ''' <summary>
    ''' ciheaderrec.ciid is not read back here. GetCiId looks it up afterwards by meal name and menu
    ''' meal id.
    ''' </summary>
    Public Function InsertCiHeader() As Boolean
        Dim CMD As OleDbCommand 'create an OleDB command for the cooking instructions header
        cimsg = "" 'reset the error message
        InsertCiHeader = False
        CMD = New OleDbCommand("InsertCiHeader", conn)
        CMD.CommandType = CommandType.StoredProcedure
        ' OLE DB passes parameters by position, not by name, so this order must match the stored
        ' procedure's parameter order.
        CMD.Parameters.AddWithValue("@Ci Menu Meal Id", ciheaderrec.cimenumealid)
        CMD.Parameters.AddWithValue("@Ci Meal Name", ciheaderrec.cimealname)
        CMD.Parameters.AddWithValue("@Ci Meal Date", ciheaderrec.cimealdate)
        CMD.Parameters.AddWithValue("@Ci No Served", ciheaderrec.cinoserved)
        CMD.Parameters.AddWithValue("@Ci Initial Start Option", ciheaderrec.ciinitialstartoption)
        Dim RowsAffected As Integer = CMD.ExecuteNonQuery()
        If RowsAffected <> 1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the fields of mealmethod under ciheaderrec.ciid. Both must be set before calling.
    ''' </summary>
    Public Function InsertCookingInstructions(ByVal noserved As Integer) As Boolean
        Dim CMD As OleDbCommand 'create an OleDB command for the cooking instructions
        cimsg = "" 'reset the error message
        InsertCookingInstructions = False
        CMD = New OleDbCommand("InsertCookingInstructions", conn)
        CMD.CommandType = CommandType.StoredProcedure
        CMD.Parameters.AddWithValue("@Ci Id", ciheaderrec.ciid)
        ' Zero or empty values are written as database nulls. ReadSelectedCookingInstructions
        ' turns those nulls back into zero or Nothing, so the two methods must stay in step.
        If mealmethod.recipeid = 0 Then
            CMD.Parameters.AddWithValue("@Recipe Id", DBNull.Value)
        Else
            CMD.Parameters.AddWithValue("@Recipe Id", mealmethod.recipeid)
        End If
        ' For a Date, Nothing is the default value (midnight on the first day of year 1), so an
        ' unset time is stored as null.
        If mealmethod.servetime = Nothing Then
            CMD.Parameters.AddWithValue("@Action Time", DBNull.Value)
        Else
            CMD.Parameters.AddWithValue("@Action Time", mealmethod.servetime)
        End If
        ' In VB, a string equals Nothing when it is empty as well, so an empty description is also
        ' stored as null.
        If mealmethod.description = Nothing Then
            CMD.Parameters.AddWithValue("@Activ", DBNull.Value)
        Else
            CMD.Parameters.AddWithValue("@Activ", mealmethod.description)
        End If
        If mealmethod.checkpoint = 0 Then
            CMD.Parameters.AddWithValue("@Check Point", DBNull.Value)
        Else
            CMD.Parameters.AddWithValue("@Check Point", mealmethod.checkpoint)
        End If
        If mealmethod.done = 0 Then
            CMD.Parameters.AddWithValue("@Compl", DBNull.Value)
        Else
            CMD.Parameters.AddWithValue("@Compl", mealmethod.done)
        End If
        If mealmethod.curstep = 0 Then
            CMD.Parameters.AddWithValue("@Curr", DBNull.Value)
        Else
            CMD.Parameters.AddWithValue("@Curr", mealmethod.curstep)
        End If
        Dim RowsAffected As Integer = CMD.ExecuteNonQuery()
        If RowsAffected <> 1 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rows with no PreparationTime are skipped. On error it returns False with cimsg set, and
    ''' mealmethods may hold the rows read before the failure.
    ''' </summary>
    Public Function ReadMealRecipeMethods() As Boolean
        'read the meal recipe instructions for a dish prior to cooking it
        'CREATE THE SQL COMMAND TO READ THE MEAL RECIPE METHODS
        Dim CMD As OleDbCommand
        Dim temp As MealRecipeMethod
        ReadMealRecipeMethods = False 'set return value to false
        cimsg = ""
        CMD = New OleDbCommand("ReadMealRecipeMethods", conn)
        'inititalise the collection to hold the meal recipe
        mealmethods = New List(Of MealRecipeMethod)

        CMD.Parameters.AddWithValue("@Meal Id", ciheaderrec.cimenumealid.ToString)
        CMD.CommandType = CommandType.StoredProcedure
        Try
            rdr = CMD.ExecuteReader 'retrieve the record into the data reader
            While rdr.Read()
                'while we have data, add record to the meal methods list
                temp = New MealRecipeMethod
                temp.recipeid = rdr("RecipeId")
                temp.recipename = rdr("RecipeName")
                If Not rdr.Item("PreparationTime") Is DBNull.Value Then
                    temp.preparationtime = rdr("PreparationTime")
                    ' The MinStandingTime column fills cookingtime.
                    temp.cookingtime = rdr("MinStandingTime")
                    temp.maxstandingtime = rdr("MaxStandingTime")
                    temp.methodsequence = rdr("MethodSequence")
                    temp.description = rdr("Description")
                    mealmethods.Add(temp)
                End If
            End While
        Catch ex As Exception
            cimsg = ex.Message
            GoTo exception
        End Try
        ReadMealRecipeMethods = True
        Return ReadMealRecipeMethods
exception:
        Return ReadMealRecipeMethods
    End Function
    Public Function ReadMealRecipes(ByVal servetime As Date) As Boolean
        'read the meal recipe names
        'CREATE THE SQL COMMAND TO READ THE MEAL RECIPES
        Dim mealtime As Date
        Dim CMD As OleDbCommand
        Dim temp As MealRecipeMethod
        ReadMealRecipes = False 'set return value to false
        cimsg = ""
        CMD = New OleDbCommand("ReadMealRecipes", conn)

        ' mealtime starts at the default Date, so only the hour and minute are kept. A servetime
        ' of 18:45:30 becomes 18:45 on the default day.
        mealtime += New TimeSpan(servetime.Hour, servetime.Minute, 0)
        mealnames = New ObjectModel.ObservableCollection(Of MealRecipeMethod)
        CMD.Parameters.AddWithValue("@Meal Id", ciheaderrec.cimenumealid.ToString)
        CMD.CommandType = CommandType.StoredProcedure
        Try
            rdr = CMD.ExecuteReader 'retrieve the record into the data reader
            While rdr.Read()
                'while we have data, add record to the meal names list
                temp = New MealRecipeMethod
                temp.recipeid = rdr("RecipeId")
                temp.recipename = rdr("RecipeName") 'recipe name
                ' A missing serving count is stored as 0, which FormatRecipeIngredients prints
                ' unscaled.
                If rdr.Item("NumberOfPeople") Is DBNull.Value Then
                    temp.recipenoserved = 0
                Else
                    temp.recipenoserved = rdr.Item("NumberOfPeople") ' recipe serving
                End If

                temp.servetime = mealtime
                mealnames.Add(temp)
            End While
        Catch ex As Exception
            cimsg = ex.Message
            GoTo exception
        End Try
        ReadMealRecipes = True
        Return ReadMealRecipes
exception:
        Return ReadMealRecipes
    End Function
    ''' <summary>
    ''' Returns True even when the read fails, so callers must check cimsg for an error.
    ''' </summary>
    Public Function ReadSelectedCookingInstructions() As Boolean
        'INITIALIZE THE SQL COMMAND TO READ THE SELECTED COOKING INSTRUCTIONS
        Dim CMD As New OleDbCommand("ReadSelectedCookingInstructions", conn)
        cimsg = ""
        'initialise the collection to hold the meal recipe
        mealmethods = New List(Of MealRecipeMethod)

        CMD.Parameters.AddWithValue("@Ci Id", ciheaderrec.ciid) 'add parameter
        CMD.CommandType = CommandType.StoredProcedure 'set command type to stored procedure
        Try
            rdr = CMD.ExecuteReader 'retrieve the record into the data reader
            While rdr.Read()
                'while we have data, add record to the mealmethods collection
                mealmethod = New MealRecipeMethod  'initialise the object
                If rdr.Item("RecipeId") Is DBNull.Value Then
                    mealmethod.recipeid = 0
                Else
                    mealmethod.recipeid = rdr("RecipeId")
                End If

                If rdr("ActionTime") Is DBNull.Value Then
                    mealmethod.servetime = Nothing
                Else
                    mealmethod.servetime = rdr.Item("ActionTime")
                End If
                If rdr("Activity") Is DBNull.Value Then
                    mealmethod.description = Nothing
                Else
                    mealmethod.description = rdr.Item("Activity")
                End If
                If rdr("CheckPoint") Is DBNull.Value Then
                    mealmethod.checkpoint = 0
                Else
                    mealmethod.checkpoint = rdr.Item("CheckPoint") 'checkpoint
                End If
                If rdr("Completed") Is DBNull.Value Then
                    mealmethod.done = 0
                Else
                    mealmethod.done = rdr.Item("Completed") 'Done
                End If

                If rdr.Item("IsCurrent") Is DBNull.Value Then
                    mealmethod.curstep = 0
                Else
                    mealmethod.curstep = rdr.Item("IsCurrent") 'currentstep
                End If
                If rdr.Item("RecipeName") Is DBNull.Value Then
                    mealmethod.recipename = Nothing
                Else
                    mealmethod.recipename = rdr.Item("RecipeName")
                End If

                mealmethods.Add(mealmethod)
            End While

        Catch ex As Exception
            cimsg = ex.Message
        End Try
        ReadSelectedCookingInstructions = True 'set the return value to true
        Return ReadSelectedCookingInstructions
    End Function

    Public Function UpdateCiHeader() As Boolean
        'CREATE THE SQL COMMAND TO UPDATE THE CI HEADER RECORD
        Dim CMD As OleDbCommand
        UpdateCiHeader = False
        cimsg = ""
        CMD = New OleDbCommand("UpdateCiHeader", conn)
        CMD.CommandType = CommandType.StoredProcedure
        ' The start option comes before the id here because OLE DB binds parameters by position;
        ' swapping the two lines would swap the values.
        CMD.Parameters.AddWithValue("@Ci Initial Start Option", ciheaderrec.ciinitialstartoption)
        CMD.Parameters.AddWithValue("@Ci Id", ciheaderrec.ciid)
        'execute the command and get the number of rows affected
        Dim RowsAffected As Integer
        RowsAffected = CMD.ExecuteNonQuery()
        'if it is not affected, then we can assume it was not successful and return an error
        If RowsAffected <> 1 Then
            Return False
        End If
        Return True
    End Function


End Class

''' <summary>
''' Data holder for one cooking instructions header. cimealfullname is built by CreateCookList, not
''' by this class.
''' </summary>
Public Class CiHeader
    Private _ciid As Integer
    Public Property ciid() As Integer
        Get
            Return _ciid
        End Get
        Set(ByVal value As Integer)
            _ciid = value
        End Set
    End Property
    Private _cimenumealid As Integer
    Public Property cimenumealid() As Integer
        Get
            Return _cimenumealid
        End Get
        Set(ByVal value As Integer)
            _cimenumealid = value
        End Set
    End Property
    Private _cimealname As String
    Public Property cimealname() As String
        Get
            Return _cimealname
        End Get
        Set(ByVal value As String)
            _cimealname = value
        End Set
    End Property
    Private _cimealdate As Date
    Public Property cimealdate() As Date
        Get
            Return _cimealdate
        End Get
        Set(ByVal value As Date)
            _cimealdate = value
        End Set
    End Property
    Private _cinoserved As Integer
    Public Property cinoserved() As Integer
        Get
            Return _cinoserved
        End Get
        Set(ByVal value As Integer)
            _cinoserved = value
        End Set
    End Property
    Private _cimealfullname As String
    Public Property cimealfullname() As String
        Get
            Return _cimealfullname
        End Get
        Set(ByVal value As String)
            _cimealfullname = value
        End Set
    End Property

    Private _ciinitialstartoption As Integer
    Public Property ciinitialstartoption() As Integer
        Get
            Return _ciinitialstartoption
        End Get
        Set(ByVal value As Integer)
            _ciinitialstartoption = value
        End Set
    End Property
End Class

''' <summary>
''' One step or dish of a meal. A zero id, flag or count, a default date, and an empty description
''' all mean "not set" and are saved as database nulls.
''' </summary>
Public Class MealRecipeMethod
    Private _curstep As Integer
    Public Property curstep() As Integer
        Get
            Return _curstep
        End Get
        Set(ByVal value As Integer)
            _curstep = value
        End Set
    End Property
    Private _done As Integer
    Public Property done() As Integer
        Get
            Return _done
        End Get
        Set(ByVal value As Integer)
            _done = value
        End Set
    End Property
    Private _checkpoint As Integer
    Public Property checkpoint() As Integer
        Get
            Return _checkpoint
        End Get
        Set(ByVal value As Integer)
            _checkpoint = value
        End Set
    End Property
    Private _recipeid As Integer
    Public Property recipeid() As Integer
        Get
            Return _recipeid
        End Get
        Set(ByVal value As Integer)
            _recipeid = value
        End Set
    End Property
    Private _recipename As String
    Public Property recipename() As String
        Get
            Return _recipename
        End Get
        Set(ByVal value As String)
            _recipename = value
        End Set
    End Property
    Private _preparationtime As Single
    Public Property preparationtime() As Single
        Get
            Return _preparationtime
        End Get
        Set(ByVal value As Single)
            _preparationtime = value
        End Set
    End Property
    Private _cookingtime As Single
    Public Property cookingtime() As Single
        Get
            Return _cookingtime
        End Get
        Set(ByVal value As Single)
            _cookingtime = value
        End Set
    End Property
    Private _maxstandingtime As Single
    Public Property maxstandingtime() As Single
        Get
            Return _maxstandingtime
        End Get
        Set(ByVal value As Single)
            _maxstandingtime = value
        End Set
    End Property
    Private _methodsequence As Integer
    Public Property methodsequence() As Integer
        Get
            Return _methodsequence
        End Get
        Set(ByVal value As Integer)
            _methodsequence = value
        End Set
    End Property
    Private _description As String
    Public Property description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Private _servetime As Date
    Public Property servetime() As Date
        Get
            Return _servetime
        End Get
        Set(ByVal value As Date)
            _servetime = value
        End Set
    End Property
    Private _recipenoserved As Integer
    Public Property recipenoserved() As Integer
        Get
            Return _recipenoserved
        End Get
        Set(ByVal value As Integer)
            _recipenoserved = value
        End Set
    End Property
    Private _mealnoserved As Integer
    Public Property mealnoserved() As Integer
        Get
            Return _mealnoserved
        End Get
        Set(ByVal value As Integer)
            _mealnoserved = value
        End Set
    End Property

End Class
