' Fills the shared recipenamelist with one RecipeNames record per row of the ReadRecipeNames
' stored query. Each record pairs a recipe with its category id and name, its frequency and its
' last-used date, all read through the shared conn connection and rdr reader.
Imports System.Data.OleDb

Public Class RecipeNames
    Public Shared recipenamelist As List(Of RecipeNames)
    Public Property recipeid As Integer
    Public Property recipename As String
    Public Property categoriesid As Integer
    Public Property categoriesname As String
    Public Property frequency As Integer
    Public Property lastused As DateTime

    Public Shared Function ReadRecipeNames() As Boolean
        Dim rnrec As RecipeNames
        Dim cmd As New OleDbCommand("ReadRecipeNames", conn)


        ' The list is replaced rather than appended to, so it reflects only the latest call. These
        ' columns are read without DBNull checks.
        recipenamelist = New List(Of RecipeNames)
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        While rdr.Read
            rnrec = New RecipeNames
            rnrec.recipeid = rdr("RecipeId")
            rnrec.recipename = rdr("RecipeName")
            rnrec.categoriesid = rdr("CategoriesId")
            rnrec.categoriesname = rdr("CategoriesName")
            rnrec.frequency = rdr("Frequency")
            rnrec.lastused = rdr("LastUsed")
            recipenamelist.Add(rnrec)
        End While

        Return True
    End Function
End Class
