Imports System.Data.OleDb
Public Class Category
    Public msg As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Returns True only when exactly one row is deleted. Zero rows, or more than one, returns
    ''' False.
    ''' </summary>
    Public Function DbDeleteCategory(ByVal catid As Integer) As Boolean
        'CREATE THE SQL COMMAND TO DELETE THE CATEGORY RECORD
        Dim CMD As New OleDbCommand("DeleteCategory", conn)
        DbDeleteCategory = False
        'add parameters to the command
        CMD.Parameters.AddWithValue("@Category Id", catid.ToString)
        CMD.CommandType = CommandType.StoredProcedure
        'execute the command and get the number of rows affected
        Dim RowsAffected As Integer = CMD.ExecuteNonQuery()
        'if it is affected, then we can assume it was successful and return true
        If RowsAffected = 1 Then Return True
        Return DbDeleteCategory
    End Function
    ''' <summary>
    ''' Linear search of Recipes.categorieslist that returns the first category with this id, or
    ''' Nothing when none matches. ReadCategories must have filled the list first, because looping
    ''' over a list that is Nothing throws.
    ''' </summary>
    Public Function FindCategory(ByVal catid As Integer) As Recipes.Categories
        Dim localCat As Recipes.Categories = Nothing
        For Each Category As Recipes.Categories In Recipes.categorieslist
            If catid = Category.categoriesid Then
                localCat = Category
                Exit For
            End If
        Next
        Return localCat
    End Function

    ''' <summary>
    ''' Returns -1 and sets msg when the read fails. Returns 0 when the query yields no rows, and
    ''' the last row's count when it yields several.
    ''' </summary>
    Public Function GetIngredientRecipeCount(ByVal ingid As Integer) As Integer
        'this will read the ingredient record for the specified ingredientid and return the count for how many recipes use the ingredient

        Dim RecipeCount As Integer
        'create the sql command to read the recipe count
        Dim cmd As New OleDbCommand("IngredientRecipesCount", conn)
        msg = "" 'initialise the error message
        Dim Result As Integer = -1
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@InId", ingid.ToString)
        'get the data
        Try
            rdr = cmd.ExecuteReader
            While rdr.Read
                RecipeCount = rdr.Item("CountOfRecipes")
            End While
            rdr.Close()
        Catch ex As Exception
            If Not rdr Is Nothing Then rdr.Close()
            msg = "Error reading recipe count. " & ex.Message
            GoTo exception
        End Try
        Return RecipeCount
exception:
        Return Result
    End Function
    ''' <summary>
    ''' Returns the index of the first matching name, or -1. Case is ignored, and only the given
    ''' name is trimmed before comparing.
    ''' </summary>
    Public Function IsCategoryInList(ByVal mname As String) As Integer
        Dim exists As Integer = -1
        'Checks the category name and returns its position in the current categories list
        'Returns -1 if not found
        'This prevents duplicate category names

        For i = 0 To Recipes.categorieslist.Count - 1
            If mname.Trim.ToLower = Recipes.categorieslist(i).categoriesname.ToLower Then
                Return i
            End If
        Next
        Return exists
    End Function
    ''' <summary>
    ''' Replaces Recipes.categorieslist with a new collection on every call, so anything still
    ''' holding the previous collection will not see the new rows. Always returns True; database
    ''' errors are thrown to the caller.
    ''' </summary>
    Public Function ReadCategories() As Boolean
        'this will populate the categories observable collection with all records of categories
        'create the sql command to read all categories
        Dim CMD As New OleDbCommand("ReadCategories", conn)
        'create the categories collection
        Recipes.categorieslist = New ObjectModel.ObservableCollection(Of Recipes.Categories)
        CMD.CommandType = CommandType.StoredProcedure
        rdr = CMD.ExecuteReader
        While rdr.Read
            'create an instance of the Categories class
            Dim crd As New Recipes.Categories
            'add a Category record
            crd.categoriesid = rdr.Item("CategoriesId")
            crd.categoriesname = rdr.Item("CategoriesName")
            ' A null parent is stored as -1, so callers test for -1 rather than Nothing.
            If rdr.Item("ParentCategory") Is DBNull.Value Then
                crd.parent = -1
            Else
                crd.parent = rdr.Item("ParentCategory")
            End If
            If rdr.Item("ParentName") Is DBNull.Value Then
                crd.parentname = ""
            Else
                crd.parentname = rdr.Item("ParentName")
            End If
            ' Zero means collapsed; any other value means expanded.
            If rdr.Item("IsExpanded") = 0 Then
                crd.isexpanded = False
            Else
                crd.isexpanded = True
            End If
            Recipes.categorieslist.Add(crd)
        End While
        rdr.Close()
        Return True
    End Function

End Class
