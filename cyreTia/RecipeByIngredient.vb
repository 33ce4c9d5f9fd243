' Looks up recipes that use one, two or three given ingredients, and rewrites ingredient ids in
' recipes, shopping list items and import translations, all through stored procedures on
' DbCommon.conn. ReadRecipes fills this instance's recipelist and leaves a status text in
' DbCommon.dberrormsg. The update methods clear that text first and put any exception message
' there instead of throwing.
Imports System.Data.OleDb

Public Class RecipeByIngredient
    ' db fields
    Private _recipeid As Integer
    Public Property recipeid As Integer
        Get
            Return _recipeid
        End Get
        Set(value As Integer)
            _recipeid = value
        End Set
    End Property

    Private _recipename As String
    Public Property recipename As String
        Get
            Return _recipename
        End Get
        Set(value As String)
            _recipename = value
        End Set
    End Property
    Private _isselected As Boolean
    Public Property isselected As Boolean
        Get
            Return _isselected
        End Get
        Set(value As Boolean)
            _isselected = value
        End Set
    End Property
    ''' <summary>
    ''' Rebuilt by each ReadRecipes call on this instance; its entries have only id and name set.
    ''' </summary>
    Public recipelist As List(Of RecipeByIngredient)

    ' methods
    Public Function ReadRecipes(ByVal numberofingredients As String,
                                ByRef sqlids As Integer()) As Boolean
        ' numberofingredients picks both the procedure name and how many entries of sqlids are
        ' bound, so sqlids needs at least that many elements. For "2" the command is
        ' RecipesByIngredient2 with sqlids(0) and sqlids(1). Any value other than "1", "2" or "3"
        ' returns False with a message before any query runs.
        Dim recipe As RecipeByIngredient
        Dim selectcmd As OleDbCommand
        Select Case numberofingredients
            Case "1", "2", "3"
            Case Else
                DbCommon.dberrormsg = "Invalid number of ingredients"
                Return False
        End Select
        selectcmd = New OleDbCommand("RecipesByIngredient" & numberofingredients, DbCommon.conn)
        DbCommon.dberrormsg = ""
        ReadRecipes = False

        recipelist = New List(Of RecipeByIngredient)
        ' OleDb binds parameters by position, not by name, so they must be added in the
        ' procedure's parameter order.
        selectcmd.Parameters.AddWithValue("@Ingredient Id1", sqlids(0))
        ' The string is converted to a number for this comparison, so "3" passes both tests and
        ' adds all three ids.
        If numberofingredients >= 2 Then
            selectcmd.Parameters.AddWithValue("@Ingredient Id2", sqlids(1))
        End If
        If numberofingredients = 3 Then
            selectcmd.Parameters.AddWithValue("@Ingredient Id3", sqlids(2))
        End If
        selectcmd.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = selectcmd.ExecuteReader
        Do While DbCommon.rdr.Read
            recipe = New RecipeByIngredient
            recipe.recipeid = DbCommon.rdr("RecipeId")
            recipe.recipename = DbCommon.rdr("RecipeName")
            recipelist.Add(recipe)
        Loop
        ' On success dberrormsg carries a status such as "4 recipes found " or "No recipes found",
        ' not only error text.
        If recipelist.Count > 0 Then
            DbCommon.dberrormsg = recipelist.Count.ToString & " recipes found "
        Else
            DbCommon.dberrormsg = "No recipes found"
        End If

        Return True

    End Function

    ''' <summary>
    ''' Replaces oldid with newid in one recipe's ingredient rows. If the command throws, rwcnt
    ''' keeps its default 0 and the result is False. Otherwise the row count is converted to
    ''' Boolean, so any nonzero count is True: 2 rows gives True and 0 gives False.
    ''' </summary>
    Public Function UpdateRecipeIngredient(ByRef newid As Integer,
                                           ByRef rcpid As Integer,
                                           ByRef oldid As Integer) As Boolean
        Dim rwcnt As Integer
        Dim updatecmd As OleDbCommand
        DbCommon.dberrormsg = ""
        updatecmd = New OleDbCommand("UpdateRecipeIngredient", DbCommon.conn)
        updatecmd.Parameters.AddWithValue("@NewIngredient Id", newid)
        updatecmd.Parameters.AddWithValue("@Recipe Id", rcpid)
        updatecmd.Parameters.AddWithValue("@Ingredient Id", oldid)
        Try
            updatecmd.CommandType = CommandType.StoredProcedure
            rwcnt = updatecmd.ExecuteNonQuery

        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try
        Return rwcnt
    End Function
    ''' <summary>
    ''' Same pattern as UpdateRecipeIngredient but with no recipe id, so the procedure gets only the
    ''' new and old ids, in that order.
    ''' </summary>
    Public Function UpdateShoppingListItem(ByRef newid As Integer,
                                           ByRef oldid As Integer) As Boolean
        Dim rwcnt As Integer
        Dim updatecmd As OleDbCommand
        DbCommon.dberrormsg = ""
        updatecmd = New OleDbCommand("UpdateShoppingListItem", DbCommon.conn)
        updatecmd.Parameters.AddWithValue("@New Ingredient Id", newid)
        updatecmd.Parameters.AddWithValue("@Old Ingredient Id", oldid)
        Try
            updatecmd.CommandType = CommandType.StoredProcedure
            rwcnt = updatecmd.ExecuteNonQuery

        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try
        Return rwcnt
    End Function
    ''' <summary>
    ''' Same pattern again. A count of 0 and a caught exception both return False, and only a
    ''' non-empty dberrormsg tells them apart.
    ''' </summary>
    Public Function UpdateImportTranslationId(ByRef newid As Integer,
                                           ByRef oldid As Integer) As Boolean
        Dim rwcnt As Integer
        Dim updatecmd As OleDbCommand
        DbCommon.dberrormsg = ""
        updatecmd = New OleDbCommand("UpdateImportTranslationId", DbCommon.conn)
        updatecmd.Parameters.AddWithValue("@New Ingredient Id", newid)
        updatecmd.Parameters.AddWithValue("@Old Ingredient Id", oldid)
        Try
            updatecmd.CommandType = CommandType.StoredProcedure
            rwcnt = updatecmd.ExecuteNonQuery

        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try
        Return rwcnt
    End Function


End Class
