' Loads every row from the ReadBulkRecipes stored query into bulkrecipelist as BulkRecipe records,
' which expose the fields of IMenuWizRecipeListRecord. It reads through the shared conn connection
' and rdr reader, and closes the reader once all rows are consumed.
Imports System.Data.OleDb

Public Class BulkRecipe
    Implements IMenuWizRecipeListRecord
    ''' <summary>
    ''' Rebuilt from scratch on each ReadRecipeList call. The records placed in it leave their own
    ''' list as Nothing.
    ''' </summary>
    Public bulkrecipelist As List(Of BulkRecipe)
    Public Property recipeid As Integer
    Public Property recipename As String Implements IMenuWizRecipeListRecord.recipename
    Public Property frequency As Integer Implements IMenuWizRecipeListRecord.frequency
    Public Property lastused As DateTime Implements IMenuWizRecipeListRecord.lastused
    Public Property numberofpeople As Integer Implements IMenuWizRecipeListRecord.numberofpeople
    Public Property prepcooktime As Single Implements IMenuWizRecipeListRecord.prepcooktime

    Public Function ReadRecipeList() As Boolean
        Dim brec As BulkRecipe
        Dim cmd As New OleDbCommand(" ReadBulkRecipes", conn)


        bulkrecipelist = New List(Of BulkRecipe)
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        While rdr.Read
            brec = New BulkRecipe
            brec.recipeid = rdr("RecipeId")
            brec.recipename = rdr("RecipeName")
            brec.frequency = rdr("Frequency")
            brec.lastused = rdr("LastUsed")
            ' A missing head count or preparation time becomes 0, because a DBNull cannot be
            ' converted to a number.
            If rdr("NumberOfPeople") Is DBNull.Value Then
                brec.numberofpeople = 0
            Else
                brec.numberofpeople = rdr("NumberOfPeople")
            End If
            If rdr("PreparationTime") Is DBNull.Value Then
                brec.prepcooktime = 0
            Else
                brec.prepcooktime = rdr("PreparationTime")
            End If
            ' prepcooktime is the sum of the two columns. PreparationTime 15 and CookingTime 30
            ' give 45, and a null preparation time with CookingTime 20 gives 20.
            If Not rdr("CookingTime") Is DBNull.Value Then
                brec.prepcooktime += rdr("CookingTime")
            End If

            bulkrecipelist.Add(brec)
        End While
        rdr.Close()

        ' Reaching this line means the read completed; a database error surfaces as an exception
        ' instead.
        Return True
    End Function
End Class
