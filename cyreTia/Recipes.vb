' Loads, saves and deletes one recipe through stored procedures on the shared DbCommon connection,
' and scales ingredient quantities. The instance fields hold the recipe being edited: its header,
' its ingredient and method lists, and its categories. The read methods fill those fields from the
' database, and the insert, update and delete methods send the same fields back, so
' recipeheader.recipeid must be set before any of them runs. Each database method clears
' DbCommon.dberrormsg first. A failure returns False, -1 or 0 and leaves the exception text in
' dberrormsg, while query results pass through the shared DbCommon.rdr reader. The shared lists
' hold category lookups used by every instance.
Imports System.Windows
Imports System.Data.OleDb
Imports System.Security
Imports System.Collections.ObjectModel

Public Class Recipes
    Public recipecategorylist As ObservableCollection(Of Categories)
    ''' <summary>
    ''' Categories attached to the recipe being edited. ReadRecipeCategories fills this list and
    ''' InsertRecipeCategories writes one row per entry.
    ''' </summary>
    Public recipecategories As ObservableCollection(Of Categories)
    ''' <summary>
    ''' Set by ReadRecipeCategories to the same category objects as recipecategories but in a
    ''' separate collection, so adds and removes on one list do not show in the other.
    ''' </summary>
    Public oldrecipecategories As ObservableCollection(Of Categories)
    Public changerecipecategories As ObservableCollection(Of Categories)
    ''' <summary>
    ''' Header of the current recipe; its recipeid is the key that every read, insert, update and
    ''' delete in this class sends.
    ''' </summary>
    Public recipeheader As RecipeHead
    ''' <summary>
    ''' After ReadRecipeMethods this list ends with one blank entry, which InsertRecipeMethods skips
    ''' because its description is empty.
    ''' </summary>
    Public recipemethodlist As ObservableCollection(Of RecipeMethod)
    ''' <summary>
    ''' After ReadRecipeIngredients this list ends with one blank entry, which
    ''' InsertRecipeIngredients skips because its name is empty.
    ''' </summary>
    Public recipeingredientlist As ObservableCollection(Of RecipeIngredient)
    ''' <summary>
    ''' Shared lookup of every category, searched by ReadRecipeCategories; it must be loaded before
    ''' that method runs or no categories are matched.
    ''' </summary>
    Public Shared categorieslist As ObservableCollection(Of Categories)
    Public Shared catdisplaylist As ObservableCollection(Of CategoriesDisplay)
    Public Shared noparentcatlist As ObservableCollection(Of Categories)

    ''' <summary>
    ''' One row of recipe header data. On read, a null number becomes 0 and a null text becomes
    ''' Nothing; on write, Nothing text and a zero numberofpeople go back as database nulls.
    ''' </summary>
    Public Class RecipeHead
        Public Property recipeid As Integer
        Public Property recipename As String
        Public Property frequency As Integer
        Public Property lastused As Date
        Public Property userinfo As String
        Public Property numberofpeople As Integer
        Public Property preparationtime As Single
        Public Property cookingtime As Single
        Public Property minstandingtime As Single
        Public Property maxstandingtime As Single
        Public Property imagesource As String
        Public Property hardcopylocation As String
    End Class
    Public Class Categories
        Implements ICloneable
        Public Property categoriesid As Integer
        Public Property categoriesname As String
        ''' <summary>
        ''' A value of -1 marks a top-level category; any other value makes ReadRecipeCategories
        ''' prefix the name with parentname.
        ''' </summary>
        Public Property parent As Integer
        Public Property parentname As String
        Public Property isexpanded As Boolean
        ''' <summary>
        ''' A shallow copy, so renaming the copy leaves the entry in the shared categorieslist
        ''' unchanged.
        ''' </summary>
        Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function
    End Class
    Public Class RecipeIngredient
        Public Property recipeid As Integer
        Public Property ingredientid As Integer
        Public Property ingredientname As String
        Public Property ingredientsequence As Integer  ' used to control order of displaying ingredients
        ''' <summary>
        ''' Text form of the amount for display and editing; realquantity holds the numeric value
        ''' behind it.
        ''' </summary>
        Public Property quantity As String
        Public Property realquantity As Single
        ''' <summary>
        ''' Zero means no unit; it is read from and written to the database as null.
        ''' </summary>
        Public Property measurementunitid As Integer
        Public Property measurementunitname As String
        Public Property preparation As String
        Public Property pluralind As Integer
        Public Property measurementplural As Integer
    End Class
    Public Class RecipeMethod
        Public Property recipeid As Integer
        ''' <summary>
        ''' ReadRecipeMethods fills cookingtime from the MinStandingTime column, and
        ''' InsertRecipeMethods sends it back in that same slot.
        ''' </summary>
        Public Property preparationtime As Single
        Public Property cookingtime As Single
        Public Property maxstandingtime As Single
        Public Property methodsequence As Integer
        Public Property description As String
    End Class
    Public Class CategoriesDisplay
        Public Property cattype As Integer
        Public Property description As String
    End Class

    ''' <summary>
    ''' Adds the header values to cm in a fixed order. OleDb matches parameters by position rather
    ''' than by name, so this order must match the stored procedure. UpdateRecipeHeader relies on it
    ''' when it appends the recipe id after these fields.
    ''' </summary>
    Private Sub BuildRecipeHeaderFields(cm As OleDbCommand)
        cm.Parameters.AddWithValue("@Recipe Name", recipeheader.recipename)
        cm.Parameters.AddWithValue("@Freq", recipeheader.frequency)
        cm.Parameters.AddWithValue("@Last Used", recipeheader.lastused)
        ' A Nothing text is sent as DBNull so the column is stored as null rather than failing the
        ' conversion.
        If recipeheader.userinfo Is Nothing Then
            cm.Parameters.AddWithValue("@User Info", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@User Info", recipeheader.userinfo)
        End If
        ' Zero people is stored as null, which ReadRecipeHeader turns back into 0.
        If recipeheader.numberofpeople = 0 Then
            cm.Parameters.AddWithValue("@Number of People", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@Number of People", recipeheader.numberofpeople)
        End If
        cm.Parameters.AddWithValue("@Preparation Time", recipeheader.preparationtime)
        cm.Parameters.AddWithValue("@Cooking Time", recipeheader.cookingtime)
        cm.Parameters.AddWithValue("@Min Standing Time", recipeheader.minstandingtime)
        cm.Parameters.AddWithValue("@Max Standing Time", recipeheader.maxstandingtime)
        If recipeheader.imagesource Is Nothing Then
            cm.Parameters.AddWithValue("@Image Source", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@Image Source", recipeheader.imagesource)
        End If
        If recipeheader.hardcopylocation Is Nothing Then
            cm.Parameters.AddWithValue("@Hard Copy Location", DBNull.Value)
        Else
            cm.Parameters.AddWithValue("@Hard Copy Location", recipeheader.hardcopylocation)
        End If
    End Sub
    ''' <summary>
    ''' Scales an ingredient by ratio and, when the scaled amount crosses its unit's threshold,
    ''' moves it to the larger or smaller linked unit. Example: realquantity 2 with ratio 3 gives 6.
    ''' If the unit's up threshold is 3 with a target of 1, then 6 &gt;= 3, so the amount becomes 6
    ''' / 3 * 1 = 2 in the muupid unit.
    ''' </summary>
    Public Shared Sub ConvertToNewQuantity(ByRef ri As RecipeIngredient, ratio As Single)
        '
        ' New ratio needs to be applied to the ingredient
        '
        Dim mu As New MeasurementUnit
        Dim sourceqty As Single
        Dim targetqty As Single
        ' The ratio is applied first, so the unit thresholds below are tested against the scaled
        ' amount.
        ri.realquantity = ri.realquantity * ratio
        ' Ingredients with no unit are only scaled; no unit change is tried.
        If ri.measurementunitid <> 0 Then
            ' Linear search of the shared unit list; Exit For leaves mu on the unit whose id
            ' matches the ingredient.
            For Each mu In MeasurementUnit.measurementunitlist
                If mu.measurementunitid = ri.measurementunitid Then
                    Exit For
                End If
            Next
            ' A ratio above 1 can only move the amount to a larger unit, and any ratio of 1 or
            ' less can only move it to a smaller one. With ratio exactly 1 the down rule is still
            ' checked.
            If ratio > 1 Then
                ' An unset up threshold means the unit has no larger unit to move to.
                If mu.sourceqtyup <> Nothing Then
                    sourceqty = DbCommon.QtyToDecimal(mu.sourceqtyup)
                    targetqty = DbCommon.QtyToDecimal(mu.targetqtyup)
                    ' The threshold is inclusive going up, so an amount exactly equal to sourceqty
                    ' converts.
                    If ri.realquantity >= sourceqty Then
                        ri.realquantity = ri.realquantity / sourceqty * targetqty
                        ri.measurementunitid = mu.muupid
                        Dim muu As MeasurementUnit = MeasurementUnit.GetMuFromList(mu.muupid)
                        ri.measurementunitname = muu.measurementunitname
                    End If
                End If
            Else
                If mu.sourceqtydown <> Nothing Then
                    sourceqty = DbCommon.QtyToDecimal(mu.sourceqtydown)
                    targetqty = DbCommon.QtyToDecimal(mu.targetqtydown)
                    ' The threshold is exclusive going down. Example: 1 with ratio 0.5 gives 0.5,
                    ' and with a down threshold of 1 and a target of 3 it becomes 0.5 / 1 * 3 =
                    ' 1.5 in the mudownid unit.
                    If ri.realquantity < sourceqty Then
                        ri.realquantity = ri.realquantity / sourceqty * targetqty
                        ri.measurementunitid = mu.mudownid
                        Dim muu As MeasurementUnit = MeasurementUnit.GetMuFromList(mu.mudownid)
                        ri.measurementunitname = muu.measurementunitname
                    End If
                End If
            End If
        End If
        ' The amount is rounded to three decimals before DbCommon.DecimalToFraction builds the
        ' display text, so realquantity keeps more precision than quantity shows.
        ri.quantity = String.Format("{0:N3}", ri.realquantity)
        ri.quantity = DbCommon.DecimalToFraction(ri.quantity)
    End Sub

    ''' <summary>
    ''' Removes every category link for the current recipe. Any result other than -1 counts as
    ''' success, so a recipe with no links still returns True. Exceptions are not caught here and
    ''' reach the caller.
    ''' </summary>
    Public Function DeleteRecipeCategories() As Boolean
        Dim returnvalue As Boolean = False
        DbCommon.dberrormsg = ""
        Dim cm As New OleDbCommand("DeleteRecipeCategories", DbCommon.conn)
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid.ToString())
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Dim recs As Integer = cm.ExecuteNonQuery()
        If recs > -1 Then
            Return True
        Else
            Return returnvalue
        End If
    End Function

    ''' <summary>
    ''' Succeeds only when exactly one header row is deleted; an exception is caught and its message
    ''' stored in dberrormsg.
    ''' </summary>
    Public Function DeleteRecipeHeader() As Boolean
        Dim returnvalue As Boolean = False
        DbCommon.dberrormsg = ""
        Dim recs As Integer
        Try
            Dim cm As New OleDbCommand("DeleteRecipeHeader", DbCommon.conn)
            cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid.ToString())
            cm.CommandType = System.Data.CommandType.StoredProcedure
            recs = cm.ExecuteNonQuery()
            If recs = 1 Then
                returnvalue = True
            End If
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try
        Return returnvalue
    End Function

    ''' <summary>
    ''' Same pattern as DeleteRecipeCategories: zero rows deleted still returns True, and exceptions
    ''' propagate.
    ''' </summary>
    Public Function DeleteRecipeMethods() As Boolean
        DbCommon.dberrormsg = ""
        Dim returnvalue As Boolean = False
        Dim cm As New OleDbCommand("DeleteRecipeMethods", DbCommon.conn)
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid.ToString())
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Dim recs As Integer = cm.ExecuteNonQuery()
        If recs > -1 Then
            Return True
        Else
            Return returnvalue
        End If
    End Function
    Public Function DeleteRecipeIngredients() As Boolean
        DbCommon.dberrormsg = ""
        Dim returnvalue As Boolean = False
        Dim cm As New OleDbCommand("DeleteRecipeIngredients", DbCommon.conn)
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid.ToString())
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Dim recs As Integer = cm.ExecuteNonQuery()
        If recs > -1 Then
            Return True
        Else
            Return returnvalue
        End If
    End Function

    ''' <summary>
    ''' Removes the recipe's menu entries. Zero rows still counts as success.
    ''' </summary>
    Public Function DeleteRecipesInMenu() As Boolean
        Dim returnvalue As Boolean = False
        Dim cm As New OleDbCommand("DeleteRecipesInMenu", DbCommon.conn)
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid.ToString())
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Dim recs As Integer = cm.ExecuteNonQuery()
        If recs > -1 Then
            Return True
        Else
            Return returnvalue
        End If
    End Function

    ''' <summary>
    ''' Sends one insert per entry in recipecategories and returns False at the first one that does
    ''' not affect exactly one row. Rows inserted before that point remain, and an empty list
    ''' returns True.
    ''' </summary>
    Public Function InsertRecipeCategories() As Boolean
        DbCommon.dberrormsg = ""
        Try
            For Each rci As Categories In recipecategories
                Dim cm As New OleDbCommand("InsertRecipeCategories", DbCommon.conn)
                cm.CommandType = System.Data.CommandType.StoredProcedure
                cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
                cm.Parameters.AddWithValue("@Categories Id", rci.categoriesid)
                Dim recs As Integer = cm.ExecuteNonQuery()
                If recs <> 1 Then
                    Return False
                End If
            Next
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the number of rows inserted. It returns 0 when the insert throws, because recs is
    ''' never assigned and keeps its default, and the message is kept in dberrormsg.
    ''' </summary>
    Public Function InsertRecipeHeader() As Integer
        Dim cm As New OleDbCommand("InsertRecipeHeader", DbCommon.conn)
        DbCommon.dberrormsg = ""
        BuildRecipeHeaderFields(cm)
        Dim recs As Integer
        Try
            cm.CommandType = System.Data.CommandType.StoredProcedure
            recs = cm.ExecuteNonQuery()
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try
        Return recs
    End Function

    ''' <summary>
    ''' Writes each named ingredient as a new row. Sequence numbers are assigned from 1 over the
    ''' rows actually written, so a list of A, blank, B is stored as A = 1, B = 2. Insertion stops
    ''' with False at the first row not inserted exactly once, and exceptions are not caught.
    ''' </summary>
    Public Function InsertRecipeIngredients() As Boolean
        DbCommon.dberrormsg = ""
        Dim ri As RecipeIngredient
        Dim sequence As Integer = 1
        For Each ri In recipeingredientlist
            ' In Visual Basic a Nothing string also equals "", so both unnamed and blank rows are
            ' skipped, including the trailing blank row from ReadRecipeIngredients.
            If ri.ingredientname = "" Then
                Continue For
            End If
            Dim cm As New OleDbCommand("InsertRecipeIngredient", DbCommon.conn)
            cm.CommandType = System.Data.CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
            cm.Parameters.AddWithValue("@Ingredient Id", ri.ingredientid)
            cm.Parameters.AddWithValue("@Ingredient Sequence", sequence.ToString())
            ' The stored amount comes from the display text, so edits to quantity are what is
            ' saved, not realquantity.
            cm.Parameters.AddWithValue("@Quant", DbCommon.QtyToDecimal(ri.quantity))
            If ri.measurementunitid = 0 Then cm.Parameters.AddWithValue("@Measurement Unit Id", DBNull.Value) Else cm.Parameters.AddWithValue("@Measurement Unit Id", ri.measurementunitid)
            ' The comparison with Nothing is also true for "", so an empty preparation is stored
            ' as null.
            If ri.preparation = Nothing Then cm.Parameters.AddWithValue("@Prep", DBNull.Value) Else cm.Parameters.AddWithValue("@Prep", ri.preparation)
            cm.Parameters.AddWithValue("@Plural Ind", DbCommon.QtyToDecimal(CStr(ri.pluralind)))
            cm.Parameters.AddWithValue("@Measurement Plural", DbCommon.QtyToDecimal(CStr(ri.measurementplural)))
            sequence += 1
            Dim recs As Integer = cm.ExecuteNonQuery()
            If recs <> 1 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Writes each method step that has a description, numbering the steps from 1 with skipped rows
    ''' leaving no gaps, and stops with False at the first row not inserted exactly once.
    ''' </summary>
    Public Function InsertRecipeMethods() As Boolean
        DbCommon.dberrormsg = ""
        Dim rm As RecipeMethod
        Dim sequence As Integer = 1
        For Each rm In recipemethodlist
            If rm.description = "" Then
                Continue For
            End If
            Dim cm As New OleDbCommand("InsertRecipeMethod", DbCommon.conn)
            cm.CommandType = System.Data.CommandType.StoredProcedure
            cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
            cm.Parameters.AddWithValue("@Preparation Time", rm.preparationtime)
            ' cookingtime is sent in the MinStandingTime slot, which ReadRecipeMethods reads back
            ' into cookingtime.
            cm.Parameters.AddWithValue("@Min Standing Time", rm.cookingtime)
            cm.Parameters.AddWithValue("@Max Standing Time", rm.maxstandingtime)
            cm.Parameters.AddWithValue("@Method Sequence", sequence.ToString())
            cm.Parameters.AddWithValue("@Descript", rm.description)
            sequence += 1
            Dim recs As Integer = cm.ExecuteNonQuery()
            If recs <> 1 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Returns the template usage count from the CountOfRecipes column, or -1 when the query
    ''' throws. If no row comes back the result is 0, and if several rows come back the last one
    ''' wins.
    ''' </summary>
    Public Function IsRecipeInTemplate() As Integer
        Dim returnvalue As Integer = -1
        Dim cm As New OleDbCommand("RecipeTemplateMealCount", DbCommon.conn)
        DbCommon.dberrormsg = ""
        cm.CommandType = System.Data.CommandType.StoredProcedure
        cm.Parameters.AddWithValue("@Recip Id", recipeheader.recipeid.ToString())
        Dim datacount As Integer
        Try
            DbCommon.rdr = cm.ExecuteReader()
            While DbCommon.rdr.Read
                datacount = CInt(DbCommon.rdr("CountOfRecipes"))
            End While
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return datacount
    End Function

    ''' <summary>
    ''' Same as IsRecipeInTemplate but counts menu usage; -1 means the query failed.
    ''' </summary>
    Public Function IsRecipeInMenu() As Integer
        Dim returnvalue As Integer = -1
        DbCommon.dberrormsg = ""
        Dim cm As New OleDbCommand("RecipeMenuCount", DbCommon.conn)
        cm.CommandType = System.Data.CommandType.StoredProcedure
        cm.Parameters.AddWithValue("@Recip Id", recipeheader.recipeid.ToString())
        Dim datacount As Integer
        Try
            DbCommon.rdr = cm.ExecuteReader()
            While DbCommon.rdr.Read
                datacount = CInt(DbCommon.rdr("CountOfRecipes"))
            End While
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return datacount
    End Function

    ''' <summary>
    ''' Fills the given header from the first row the procedure returns, keyed on its recipeid. If
    ''' no row exists, reading a column throws, so the method returns False with the message in
    ''' dberrormsg. The parameter shadows the field of the same name, and ReadRecipeComponents
    ''' passes that field in.
    ''' </summary>
    Public Function ReadRecipeHeader(ByRef recipeheader As RecipeHead) As Boolean
        Dim cm As New OleDbCommand("ReadRecipeHeader", DbCommon.conn)
        DbCommon.dberrormsg = ""
        Dim returnvalue As Boolean = False
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Try
            DbCommon.rdr = cm.ExecuteReader()
            DbCommon.rdr.Read()
            recipeheader.recipeid = CInt(DbCommon.rdr("RecipeId"))
            recipeheader.recipename = CStr(DbCommon.rdr("RecipeName"))
            If DbCommon.rdr("Frequency") Is DBNull.Value Then
                recipeheader.frequency = 0
            Else
                recipeheader.frequency = CInt(DbCommon.rdr("Frequency"))
            End If
            ' A null date becomes Nothing, which for a Date is its minimum value rather than a
            ' missing value.
            If DbCommon.rdr("LastUsed") Is DBNull.Value Then
                recipeheader.lastused = Nothing
            Else
                recipeheader.lastused = CDate(DbCommon.rdr("LastUsed"))
            End If
            If DbCommon.rdr("UserInfo") Is DBNull.Value Then
                recipeheader.userinfo = Nothing
            Else
                recipeheader.userinfo = CStr(DbCommon.rdr("UserInfo"))
            End If
            If DbCommon.rdr("NumberOfPeople") Is DBNull.Value Then
                recipeheader.numberofpeople = 0
            Else
                recipeheader.numberofpeople = CInt(DbCommon.rdr("NumberOfPeople"))
            End If
            If DbCommon.rdr("PreparationTime") Is DBNull.Value Then
                recipeheader.preparationtime = 0
            Else
                recipeheader.preparationtime = CSng(DbCommon.rdr("PreparationTime"))
            End If
            If DbCommon.rdr("CookingTime") Is DBNull.Value Then
                recipeheader.cookingtime = 0
            Else
                recipeheader.cookingtime = CSng(DbCommon.rdr("CookingTime"))
            End If
            If DbCommon.rdr("MinStandingTime") Is DBNull.Value Then
                recipeheader.minstandingtime = 0
            Else
                recipeheader.minstandingtime = CSng(DbCommon.rdr("MinStandingTime"))
            End If
            If DbCommon.rdr("MaxStandingTime") Is DBNull.Value Then
                recipeheader.maxstandingtime = 0
            Else
                recipeheader.maxstandingtime = CSng(DbCommon.rdr("MaxStandingTime"))
            End If
            If DbCommon.rdr("Frequency") Is DBNull.Value Then
                recipeheader.frequency = 0
            Else
                recipeheader.frequency = CInt(DbCommon.rdr("Frequency"))
            End If
            If DbCommon.rdr("ImageSource") Is DBNull.Value Then
                recipeheader.imagesource = Nothing
            Else
                recipeheader.imagesource = CStr(DbCommon.rdr("ImageSource"))
            End If
            If DbCommon.rdr("HardCopyLocation") Is DBNull.Value Then
                recipeheader.hardcopylocation = Nothing
            Else
                recipeheader.hardcopylocation = CStr(DbCommon.rdr("HardCopyLocation"))
            End If

        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds recipecategories and oldrecipecategories from the recipe's category ids by matching
    ''' each id against the shared categorieslist. A child category is shown with its parent prefix,
    ''' so parentname Desserts with name Cakes becomes "Desserts - Cakes". An id with no match in
    ''' categorieslist is dropped without error.
    ''' </summary>
    Public Function ReadRecipeCategories(ByRef recipeid As Integer) As Boolean
        Dim cm As New OleDbCommand("ReadRecipeCategories", DbCommon.conn)
        Dim returnvalue As Boolean = False
        DbCommon.dberrormsg = ""
        ' Both collections are replaced before the query runs, so after a failure they are left
        ' empty rather than holding the previous recipe's categories.
        recipecategories = New ObservableCollection(Of Categories)
        oldrecipecategories = New ObservableCollection(Of Categories)
        cm.Parameters.AddWithValue("@Recipe Id", recipeid)
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Try
            DbCommon.rdr = cm.ExecuteReader()
            Dim lookupid As Integer
            While DbCommon.rdr.Read
                lookupid = CInt(DbCommon.rdr("CategoriesId"))
                For Each cat As Categories In categorieslist
                    If cat.categoriesid = lookupid Then
                        ' The clone keeps the prefixed name out of the shared list; the same clone
                        ' goes into both collections, so changing one item's properties shows in
                        ' both lists.
                        Dim newcat As Categories = cat.Clone
                        If cat.parent <> -1 Then
                            newcat.categoriesname = cat.parentname & " - " & cat.categoriesname
                        End If
                        recipecategories.Add(newcat)
                        oldrecipecategories.Add(newcat)
                    End If
                Next
            End While
        Catch ex As Exception
            Beep()
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads the header, then the ingredients, then the methods for recipeheader.recipeid. It stops
    ''' at the first failure and puts the name of the failing part in front of its message. The
    ''' ingredient and method fields are replaced with new collections, so a caller holding the
    ''' previous instances will not see the new data.
    ''' </summary>
    Public Function ReadRecipeComponents() As Boolean
        DbCommon.dberrormsg = ""
        Dim returnvalue As Boolean = False
        If ReadRecipeHeader(recipeheader) = False Then
            DbCommon.dberrormsg = "Error reading recipe header details. " & DbCommon.dberrormsg
            Return returnvalue
        End If
        If ReadRecipeIngredients(recipeheader, recipeingredientlist) = False Then
            DbCommon.dberrormsg = "Error reading recipe ingredients details. " & DbCommon.dberrormsg
            Return returnvalue
        End If
        If ReadRecipeMethods(recipeheader, recipemethodlist) = False Then
            DbCommon.dberrormsg = "Error reading recipe methods details. " & DbCommon.dberrormsg
            Return returnvalue
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds a new ingredient list in the order the procedure returns rows. realquantity is taken
    ''' from the Quantity column and quantity is its fraction text from DbCommon.DecimalToFraction.
    ''' A null unit is stored as id 0 with a Nothing name.
    ''' </summary>
    Public Function ReadRecipeIngredients(ByRef recipeheader As RecipeHead, ByRef recipeingredientlist As ObservableCollection(Of RecipeIngredient)) As Boolean
        Dim cm As New OleDbCommand("ReadRecipeIngredients", DbCommon.conn)
        DbCommon.dberrormsg = ""
        Dim returnvalue As Boolean = False
        ' The new list is assigned to the ByRef argument before reading, so the caller's list is
        ' replaced even if the read then fails.
        recipeingredientlist = New ObservableCollection(Of RecipeIngredient)
        Dim recipeingredient As RecipeIngredient
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Try
            DbCommon.rdr = cm.ExecuteReader()
            While DbCommon.rdr.Read
                recipeingredient = New RecipeIngredient
                recipeingredient.recipeid = CInt(DbCommon.rdr("RecipeId"))
                recipeingredient.ingredientid = CInt(DbCommon.rdr("IngredientId"))
                recipeingredient.ingredientname = CStr(DbCommon.rdr("IngredientName"))
                recipeingredient.ingredientsequence = CInt(DbCommon.rdr("IngredientSequence"))
                recipeingredient.realquantity = CSng(DbCommon.rdr("Quantity"))
                recipeingredient.quantity = DbCommon.DecimalToFraction(recipeingredient.realquantity.ToString)
                If DbCommon.rdr("MeasurementUnitId") Is DBNull.Value Then
                    recipeingredient.measurementunitid = 0
                Else
                    recipeingredient.measurementunitid = CInt(DbCommon.rdr("MeasurementUnitId"))
                End If
                If DbCommon.rdr("MeasurementUnitName") Is DBNull.Value Then
                    recipeingredient.measurementunitname = Nothing
                Else
                    recipeingredient.measurementunitname = CStr(DbCommon.rdr("MeasurementUnitName"))
                End If
                If DbCommon.rdr("Preparation") Is DBNull.Value Then
                    recipeingredient.preparation = Nothing
                Else
                    recipeingredient.preparation = CStr(DbCommon.rdr("Preparation"))
                End If
                recipeingredient.pluralind = CInt(DbCommon.rdr("PluralInd"))
                recipeingredient.measurementplural = CInt(DbCommon.rdr("MeasurementPlural"))
                recipeingredientlist.Add(recipeingredient)
            End While
            ' A blank ingredient is always appended after a successful read, which gives an editor
            ' an empty row to fill; InsertRecipeIngredients skips it.
            recipeingredient = New RecipeIngredient
            recipeingredientlist.Add(recipeingredient)
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a new method list in the order the procedure returns rows. Null times become 0 and a
    ''' null description becomes Nothing. A trailing blank step is appended, which
    ''' InsertRecipeMethods skips.
    ''' </summary>
    Public Function ReadRecipeMethods(ByRef recipeheader As RecipeHead, ByRef recipemethodlist As ObservableCollection(Of RecipeMethod)) As Boolean
        Dim cm As New OleDbCommand("ReadRecipeMethods", DbCommon.conn)
        DbCommon.dberrormsg = ""
        Dim returnvalue As Boolean = False
        recipemethodlist = New ObservableCollection(Of RecipeMethod)
        Dim recipemethod As RecipeMethod
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
        cm.CommandType = System.Data.CommandType.StoredProcedure
        Try
            DbCommon.rdr = cm.ExecuteReader()
            While DbCommon.rdr.Read
                recipemethod = New RecipeMethod
                recipemethod.recipeid = CInt(DbCommon.rdr("RecipeId"))
                If DbCommon.rdr("PreparationTime") Is DBNull.Value Then
                    recipemethod.preparationtime = 0
                Else
                    recipemethod.preparationtime = CSng(DbCommon.rdr("PreparationTime"))
                End If
                If DbCommon.rdr("MinStandingTime") Is DBNull.Value Then
                    recipemethod.cookingtime = 0
                Else
                    recipemethod.cookingtime = CSng(DbCommon.rdr("MinStandingTime"))
                End If
                If DbCommon.rdr("MaxStandingTime") Is DBNull.Value Then
                    recipemethod.maxstandingtime = 0
                Else
                    recipemethod.maxstandingtime = CSng(DbCommon.rdr("MaxStandingTime"))
                End If
                recipemethod.methodsequence = CInt(DbCommon.rdr("MethodSequence"))
                If DbCommon.rdr("Description") Is DBNull.Value Then
                    recipemethod.description = Nothing
                Else
                    recipemethod.description = CStr(DbCommon.rdr("Description"))
                End If
                recipemethodlist.Add(recipemethod)
            End While
            recipemethod = New RecipeMethod
            recipemethodlist.Add(recipemethod)
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the count from the RcpCnt column, 0 if no row comes back, or -1 when the query
    ''' throws.
    ''' </summary>
    Public Function RecipeInCookingInstructions() As Integer
        Dim returnvalue As Integer = -1
        Dim cm As New OleDbCommand("RecipeInCookingInstructions", DbCommon.conn)
        DbCommon.dberrormsg = ""
        cm.CommandType = System.Data.CommandType.StoredProcedure
        cm.Parameters.AddWithValue("@Recip Id", recipeheader.recipeid.ToString())
        Dim datacount As Integer
        Try
            DbCommon.rdr = cm.ExecuteReader()
            While DbCommon.rdr.Read
                datacount = CInt(DbCommon.rdr("RcpCnt"))
            End While
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Return returnvalue
        End Try
        Return datacount
    End Function

    ''' <summary>
    ''' Rewrites the header row for recipeheader.recipeid and returns the affected row count, or 0
    ''' if the command throws.
    ''' </summary>
    Public Function UpdateRecipeHeader() As Integer
        Dim cm As New OleDbCommand("UpdateRecipeHeader", DbCommon.conn)
        DbCommon.dberrormsg = ""
        Dim recs As Integer
        BuildRecipeHeaderFields(cm)
        ' The recipe id is added after the header fields, so because OleDb binds by position it
        ' must be the procedure's last parameter.
        cm.Parameters.AddWithValue("@Recipe Id", recipeheader.recipeid)
        Try
            cm.CommandType = System.Data.CommandType.StoredProcedure
            recs = cm.ExecuteNonQuery()
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try
        Return recs
    End Function


End Class
