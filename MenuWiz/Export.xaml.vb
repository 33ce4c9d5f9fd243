' Builds a zip archive of the recipes the user has queued in this window, containing the recipe
' data as XML plus any recipe images. Recipes are queued from the main window's current item, with
' their ids and names kept in a list that runs parallel to the list box. On export, the queued ids
' are written into the TempRecipes table through stored procedures. The export queries join
' against that table, so only queued recipes and the ingredients and units they use are read. The
' table is emptied again once the archive is saved.
Imports System.Data.OleDb
Imports System.IO
Imports Ionic.Zip
Imports cyreTia.DbCommon

Public Class Export
    ''' <summary>
    ''' Holds the queued recipes in the same order as the entries in rlist, so one index addresses
    ''' both; AddRecipe and deleterecipe_Click keep the two in step.
    ''' </summary>
    Dim exportlist As List(Of ExStruct)
    ''' <summary>
    ''' Rebuilt on every export, then filled and patched by ExportRecipe and FixNullFields.
    ''' </summary>
    Dim ds As DataSet
    Public Structure ExStruct
        Public recipename As String
        Public recipeid As Integer
    End Structure

    Sub New()
        MyBase.New()
        Me.InitializeComponent()

        ' Places the window 250 and 170 units right of and below the main window's corner.
        Left = GlobalData.mw.Left + 250
        Top = GlobalData.mw.Top + 170

        fname.Text = workdirectory & "\recipes.xml"
        exportlist = New List(Of ExStruct)

        Me.Show()

    End Sub

    ''' <summary>
    ''' Queues the main window's current item, but a recipe id already in the list is refused with a
    ''' beep and a message. The result is True whether or not the recipe was added.
    ''' </summary>
    Function AddRecipe() As Boolean
        AddRecipe = True
        rmessages.Text = ""
        Dim temp As ExStruct
        temp = New ExStruct
        temp.recipeid = GlobalData.currentitemid
        temp.recipename = GlobalData.currentitemname

        For Each item As ExStruct In exportlist
            If item.recipeid = temp.recipeid Then
                Beep()
                rmessages.Text = "Recipe already in list"
                Return AddRecipe
            End If
        Next
        exportlist.Add(temp)
        rlist.Items.Add(temp.recipename)
    End Function

    ''' <summary>
    ''' ExecuteNonQuery returns a count of zero or more after a delete, so emptying an already empty
    ''' table still counts as success.
    ''' </summary>
    Private Function ClearTempTable() As Boolean
        ClearTempTable = False
        Dim cs As OleDbCommand
        cs = New OleDbCommand("DeleteTempRecipes", conn)
        cs.CommandType = CommandType.StoredProcedure
        Dim affectedrows As Integer

        affectedrows = cs.ExecuteNonQuery
        If affectedrows > -1 Then Return True
    End Function

    Private Sub ExportRecipe()
        Dim fname As String = ""
        rmessages.Text = ""
        ds = New DataSet
        ' The adapters below read only the ids placed in TempRecipes, so the table must be
        ' refilled from exportlist before any query runs.
        If Not UpdateTempTable() Then
            rmessages.Text = "Error creating the list of recipes to export. Nothing exported."
            Beep()
            Exit Sub
        End If

        'Rx data adapters
        Dim recipes, rings, rmethods, ingredients, mu As OleDbDataAdapter
        recipes = New OleDbDataAdapter("SELECT * FROM Recipes INNER JOIN TempRecipes ON Recipes.RecipeId=TempRecipes.RecipeId", conn)
        rings = New OleDbDataAdapter("SELECT * FROM RecipeIngredients INNER JOIN TempRecipes ON TempRecipes.RecipeId=RecipeIngredients.RecipeId", conn)
        rmethods = New OleDbDataAdapter("SELECT * FROM RecipeMethods INNER JOIN TempRecipes ON TempRecipes.RecipeId=RecipeMethods.RecipeId", conn)
        ' DISTINCT lets an ingredient used by several queued recipes appear once; the join still
        ' carries the recipe columns.
        ingredients = New OleDbDataAdapter("SELECT DISTINCT * FROM Ingredients INNER JOIN (TempRecipes INNER JOIN RecipeIngredients ON TempRecipes.RecipeId=RecipeIngredients.RecipeId)ON Ingredients.IngredientId=RecipeIngredients.IngredientId", conn)
        mu = New OleDbDataAdapter("SELECT DISTINCT * FROM MeasurementUnits INNER JOIN (TempRecipes INNER JOIN RecipeIngredients ON TempRecipes.RecipeId=RecipeIngredients.RecipeId)ON MeasurementUnits.MeasurementUnitId=RecipeIngredients.MeasurementUnitId", conn)

        recipes.Fill(ds, "Recipes")
        rings.Fill(ds, "RecipeIngredients")
        rmethods.Fill(ds, "RecipeMethods")
        ingredients.Fill(ds, "Ingredients")
        mu.Fill(ds, "MeasurementUnits")
        ' Must run before the image loop, which relies on ImageSource holding either "-1" or a
        ' bare file name.
        FixNullFields()


        Dim stream As MemoryStream = New MemoryStream()
        ds.WriteXml(stream)

        Using zip As ZipFile = New ZipFile
            ' WriteXml leaves the stream at its end, so it is rewound for the zip entry to read
            ' the whole document.
            stream.Position = 0
            zip.AddEntry("recipes.xml", stream)
            'add image files if they are not default.
            For i As Integer = 0 To ds.Tables("Recipes").Rows.Count - 1
                If Not ds.Tables("Recipes").Rows(i).Item("ImageSource") = "-1" Then
                    fname = ds.Tables("Recipes").Rows(i).Item("ImageSource")
                    ' FixNullFields has already cut ImageSource down to a file name, so images are
                    ' always read from imagedirectory (which ends with a separator).
                    fname = imagedirectory & System.IO.Path.GetFileName(fname)
                    ' Images go under the "RecipeImages" folder inside the archive. Their names
                    ' match the bare file names written into recipes.xml. An image two recipes
                    ' share goes in once; one deleted from the folder is left out.
                    If File.Exists(fname) Then zip.UpdateFile(fname, "RecipeImages")
                End If
            Next
            ' The archive is saved under whatever path the fname box holds, which by default ends
            ' in recipes.xml.
            zip.Save(Me.fname.Text)
        End Using

        'delete temporary recipe_id list
        If Not ClearTempTable() Then
            GlobalData.mw.messages.Text = "Error clearing list of recipes."
            Beep()
            Exit Sub
        End If
        rmessages.Text = "Export file successfully created"
    End Sub

    Private Sub FixNullFields()
        'for columns with expected data, we replace null values with "-1"
        'used since Xml treats a null value differently from ""
        For i As Integer = 0 To ds.Tables("Ingredients").Rows.Count - 1
            If ds.Tables("Ingredients").Rows(i).Item("Plural") Is DBNull.Value Then _
            ds.Tables("Ingredients").Rows(i).Item("Plural") = "-1"
            If ds.Tables("Ingredients").Rows(i).Item("PreferredBrand") Is DBNull.Value Then _
            ds.Tables("Ingredients").Rows(i).Item("PreferredBrand") = "-1"

            If ds.Tables("Ingredients").Rows(i).Item("DefaultQuantity") Is DBNull.Value Then _
            ds.Tables("Ingredients").Rows(i).Item("DefaultQuantity") = "-1"

        Next

        ' Example: an ImageSource of C:\pics\cake.jpg becomes cake.jpg, while a null or empty
        ' ImageSource becomes "-1", which the export loop treats as having no image.
        For i As Integer = 0 To ds.Tables("Recipes").Rows.Count - 1
            If ds.Tables("Recipes").Rows(i).Item("NumberOfPeople") Is DBNull.Value Then _
            ds.Tables("Recipes").Rows(i).Item("NumberOfPeople") = -1
            If ds.Tables("Recipes").Rows(i).Item("HardCopyLocation") Is DBNull.Value Then _
            ds.Tables("Recipes").Rows(i).Item("HardCopyLocation") = "-1"
            If ds.Tables("Recipes").Rows(i).Item("ImageSource") Is DBNull.Value OrElse ds.Tables("Recipes").Rows(i).Item("ImageSource") = "" Then
                ds.Tables("Recipes").Rows(i).Item("ImageSource") = "-1"
            Else
                Dim tempp As String = ds.Tables("Recipes").Rows(i).Item("ImageSource")
                tempp = System.IO.Path.GetFileName(tempp)
                ds.Tables("Recipes").Rows(i).Item("ImageSource") = tempp
            End If
        Next

        For i As Integer = 0 To ds.Tables("RecipeIngredients").Rows.Count - 1
            If ds.Tables("RecipeIngredients").Rows(i).Item("MeasurementUnitId") Is DBNull.Value Then _
            ds.Tables("RecipeIngredients").Rows(i).Item("MeasurementUnitId") = -1
            If ds.Tables("RecipeIngredients").Rows(i).Item("Preparation") Is DBNull.Value Then _
            ds.Tables("RecipeIngredients").Rows(i).Item("Preparation") = "-1 "
        Next

        For i As Integer = 0 To ds.Tables("MeasurementUnits").Rows.Count - 1
            If ds.Tables("MeasurementUnits").Rows(i).Item("MuUp") Is DBNull.Value Then _
            ds.Tables("MeasurementUnits").Rows(i).Item("MuUp") = -1
            If ds.Tables("MeasurementUnits").Rows(i).Item("MuDown") Is DBNull.Value Then _
            ds.Tables("MeasurementUnits").Rows(i).Item("MuDown") = "-1 "
        Next

    End Sub

    ''' <summary>
    ''' Swaps only the folder part of the output path and keeps the chosen file name; for example,
    ''' the path C:\work\recipes.xml with folder D:\out selected becomes D:\out\recipes.xml. If the
    ''' dialog is cancelled, the path is unchanged, and True is returned either way.
    ''' </summary>
    Function GetOutputFilename() As Boolean
        GetOutputFilename = False
        rmessages.Text = ""

        Dim browse As System.Windows.Forms.FolderBrowserDialog
        browse = New System.Windows.Forms.FolderBrowserDialog

        browse.SelectedPath = workdirectory & "\"

        Dim result As System.Windows.Forms.DialogResult = browse.ShowDialog
        If result = System.Windows.Forms.DialogResult.OK Then
            If Me.fname.Text = "" Then
                Me.fname.Text = browse.SelectedPath & "\recipes.xml"
            Else
                Me.fname.Text = browse.SelectedPath & "\" & System.IO.Path.GetFileName(Me.fname.Text)
            End If
        End If


        GetOutputFilename = True
    End Function

    ''' <summary>
    ''' If the first clear fails, the function reaches its end without a Return, so it yields the
    ''' Boolean default False.
    ''' </summary>
    Private Function UpdateTempTable() As Boolean
        If Not ClearTempTable() Then
            GlobalData.mw.messages.Text = "Error clearing list of recipes."
            Beep()
        Else
            Dim cs As OleDbCommand
            Dim affectedrows As Integer
            Try
                cs = New OleDbCommand("InsertTempRecipe", conn)

                For Each item As ExStruct In Me.exportlist
                    cs.CommandType = CommandType.StoredProcedure
                    ' The command object is reused for every recipe, so its parameters are cleared
                    ' each time and each call carries exactly one id.
                    cs.Parameters.Clear()
                    cs.Parameters.AddWithValue("@Recipe Id", item.recipeid)
                    affectedrows = cs.ExecuteNonQuery
                    ' Any insert that does not add exactly one row stops the loop with False; rows
                    ' already inserted stay in TempRecipes.
                    If affectedrows <> 1 Then
                        Return False
                    End If
                Next
            Catch ex As Exception
                ' Errors are shown on the main window's message line, not on this window's
                ' rmessages.
                GlobalData.mw.messages.Text = "Creating export recipe list error. " & ex.Message
                Beep()
                Return False
            End Try
            Return True
        End If
    End Function


    Private Sub Buttons_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles rexport.Click, rcancel.Click, browse.Click
        ' One handler serves all three buttons and picks the action by the XAML name of the button
        ' clicked.
        Dim sendername = DirectCast(sender, Button).Name
        Select Case sendername
            Case "rcancel"
                Close()
            Case "rexport"
                ExportRecipe()
            Case "browse"
                GetOutputFilename()
        End Select

    End Sub

    ''' <summary>
    ''' Every menu item is hidden first; with no selection the menu is suppressed, so Delete is
    ''' offered only when an entry is selected.
    ''' </summary>
    Private Sub rlist_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles rlist.ContextMenuOpening
        For Each r As Object In rlist.ContextMenu.Items
            r.Visibility = Visibility.Collapsed
        Next
        Dim i As Integer = rlist.SelectedIndex
        If i = -1 Then
            e.Handled = True
            Exit Sub
        End If
        For Each r As Object In rlist.ContextMenu.Items
            r.Visibility = Visibility.Visible
        Next
    End Sub

    Private Sub deleterecipe_Click(sender As Object, e As RoutedEventArgs) Handles deleterecipe.Click
        'delete selected listbox item and its list item

        Dim index As Integer = rlist.SelectedIndex
        ' The same index is removed from both collections to keep them parallel; the context menu
        ' guard above ensures the index is not -1.
        rlist.Items.RemoveAt(index)
        exportlist.RemoveAt(index)
    End Sub

    Private Sub Window_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        Close()
        ' Clears the shared reference to this window so that code elsewhere can tell no export
        ' window is open.
        GlobalData.ex = Nothing
    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        ' Opens the help topic for recipe export.
        ShowHelp("exportrecipe")
    End Sub

End Class
