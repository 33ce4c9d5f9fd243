' Imports recipes into the local recipe store, either from a zip archive holding Recipes.Xml and a
' RecipeImages folder, or by downloading one recipe web page and scraping it into the recipe
' editor. For an archive, ImportRecipe loads the XML into ds, AddMeasurementUnits and
' AddIngredients match or insert units and ingredients and rewrite the archive ids inside ds, and
' AddRecipes then inserts headers, category links, ingredients, methods and images with local ids.
' For a web page, GetResults fills html and one BO, BR or WW BuildRecord family parses it into
' mr.re through the shared cursor fields. The radio buttons set the label text that
' ProccessImports switches on.
Imports System.Net
Imports System.IO
Imports System.Collections.ObjectModel
Imports cyreTia
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Ionic.Zip

Partial Public Class Import

    ''' <summary>
    ''' Cursor positions into html or tmpstring shared by all the web-page parsers; each parsing
    ''' step starts from the positions the step before it left, so the steps cannot be reordered on
    ''' their own. endmu is the end of the current amount span, where BOBuildIngr begins its search.
    ''' </summary>
    Dim tmpptr, htmlptr, endmu As Integer
    ''' <summary>
    ''' tmpstring is the text currently being split, such as one ingredient line, one method
    ''' paragraph or a serving count; tmpstring2 holds a piece cut from it, such as a candidate
    ''' quantity word.
    ''' </summary>
    Dim tmpstring, tmpstring2 As String
    Dim tmpptr2 As Integer
    Dim tmpptr3 As Integer
    ''' <summary>
    ''' Source code, "BO", "BR" or "WW", passed to GetImportTranslations; it is set only by the
    ''' website radio buttons and stays Nothing until one of them is chosen.
    ''' </summary>
    Dim importsource As String
    ''' <summary>
    ''' ds and importreport start empty at each Import click.
    ''' </summary>
    Dim ds As New DataSet
    ''' <summary>
    ''' Match flag shared by AddCategory, AddIngredients, AddMeasurementUnits and AddRecipes; each
    ''' of them resets it before its own search.
    ''' </summary>
    Dim found As Boolean
    ''' <summary>
    ''' Counts the recipes actually inserted during one archive import; ImportRecipe resets it and
    ''' reports it at the end.
    ''' </summary>
    Dim totrecipesimported As Integer
    Dim importreport As New List(Of String)
    ''' <summary>
    ''' Reused as the buffer for each newly inserted ingredient and as the object whose
    ''' IsIngredientInList does the ingredient lookup for all three web parsers.
    ''' </summary>
    Dim ingredientrec As New Ingredient
    ''' <summary>
    ''' The downloaded page after GetResults has removed line breaks and tabs; every web parser
    ''' searches it with IndexOf.
    ''' </summary>
    Dim html As String = ""
    ''' <summary>
    ''' Its translatelist, filled by GetImportTranslations, is the import-name to local-id table
    ''' that CheckTranslate searches.
    ''' </summary>
    Dim it = New ImportTrans

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Left = mw.Left + 250
        ' Places the window at a fixed offset from mw's top-left corner.
        Me.Top = mw.Top + 170
        fname.Text = workdirectory & "\recipes.xml"

        ' Setting IsChecked raises selectbuttons_Checked, which sets mwimportlabel to the archive
        ' label that ProccessImports matches.
        menuwizsource.IsChecked = True
        Me.Show()

    End Sub

    ''' <summary>
    ''' Returns the id of the "Imported Recipes" category, creating it through InsertNewCategory the
    ''' first time. -1 comes back only when that insert fails, and AddRecipes then inserts nothing.
    ''' </summary>
    Private Function AddCategory() As Integer
        Dim rstcat As Recipes.Categories
        Dim i, retcategid As Integer

        retcategid = -1
        found = False
        For i = 0 To Recipes.categorieslist.Count - 1
            rstcat = Recipes.categorieslist(i)
            ' The comparison is exact and case-sensitive.
            If rstcat.categoriesname = "Imported Recipes" Then
                Return rstcat.categoriesid

            End If
        Next

        ' Reached only when the loop returned nothing, since found is not set inside it.
        If found = False Then
            Return InsertNewCategory()
        End If

        Return retcategid

    End Function

    ''' <summary>
    ''' Matches each archive ingredient against the local list by name or plural in any pairing; for
    ''' example, archive "tomatoes" matches a local ingredient whose plural is "tomatoes". A match
    ''' keeps the local id and the archive rows are remapped to it, while an unmatched ingredient is
    ''' inserted and the rows are remapped to its new id. Returns True also when the archive has no
    ''' Ingredients table.
    ''' </summary>
    Private Function AddIngredients()

        Dim i, importid, newid As Integer
        Dim ingname, ingplural As String

        AddIngredients = False
        If ds.Tables.Item("Ingredients") Is Nothing Then
            Return True
        End If

        For i = 0 To ds.Tables.Item("Ingredients").Rows.Count - 1
            ingname = ds.Tables.Item("Ingredients").Rows(i).Item("IngredientName")
            ingplural = ds.Tables.Item("Ingredients").Rows(i).Item("Plural")
            ' The column name carries the table prefix as ReadXml produced it; this is the id the
            ' RecipeIngredients rows refer to before remapping.
            importid = ds.Tables.Item("Ingredients").Rows(i).Item("Ingredients.IngredientId")
            found = False
            For Each rec In Ingredient.ingredientlist
                If ingname = rec.ingredientname Or ingplural = rec.ingredientname Or
                  ingname = rec.plural Or ingplural = rec.plural Then
                    found = True
                    ' Equal ids need no rewrite of RecipeIngredients.
                    If importid = rec.ingredientid Then Exit For
                    ' For example, archive id 12 matched to local id 30 turns every
                    ' RecipeIngredients row whose original IngredientId is 12 into 30.
                    UpdateImportIngs(importid, rec.ingredientid)
                    Exit For
                End If
            Next
            If found = False Then
                ingredientrec = New Ingredient
                ingredientrec.ingredientname = ingname
                ' "-1" in the archive marks an absent value; plural, preferred brand and default
                ' quantity are left unset for it.
                If ingplural <> "-1" Then ingredientrec.plural = ingplural
                ingredientrec.appearsinshoppinglist = ds.Tables.Item("Ingredients").Rows(i).Item("appearsinshoppinglist")
                ingredientrec.noningredient = ds.Tables.Item("Ingredients").Rows(i).Item("noningredient")
                If ds.Tables.Item("Ingredients").Rows(i).Item("preferredbrand") = "-1" Then
                    ingredientrec.preferredbrand = Nothing
                Else
                    ingredientrec.preferredbrand = ds.Tables.Item("Ingredients").Rows(i).Item("preferredbrand")
                End If
                If ds.Tables.Item("Ingredients").Rows(i).Item("defaultquantity") = "-1" Then
                    ingredientrec.defaultquantity = Nothing
                Else
                    ingredientrec.defaultquantity = ds.Tables.Item("Ingredients").Rows(i).Item("defaultquantity")
                End If
                ' The id the insert returns is the one the archive rows are remapped to below.
                newid = ingredientrec.InsertNewIngredient()
                importreport.Add("Ingredient " & ingname & " imported.")
                UpdateImportIngs(importid, newid)
            End If


        Next


        Return True

    End Function

    ''' <summary>
    ''' Same matching and remapping as AddIngredients, applied to the RecipeIngredients
    ''' MeasurementUnitId column. An inserted unit's up and down units are mapped the same way.
    ''' </summary>
    Private Function AddMeasurementUnits() As Boolean

        Dim i, importid, newid As Integer
        Dim mname, mplural As String
        Dim strqty As String
        Dim tmpmunit As MeasurementUnit
        Dim curmunit As MeasurementUnit
        ' Archive unit id to local unit id, filled for both matched and inserted units, so the
        ' second pass can resolve up and down links to either kind.
        Dim muids As New Dictionary(Of Integer, Integer)
        ' Inserted units keyed by their row index in the MeasurementUnits table, so the second
        ' pass can read MuUp and MuDown again from the same row.
        Dim newunits As New Dictionary(Of Integer, MeasurementUnit)

        AddMeasurementUnits = False
        If ds.Tables.Item("MeasurementUnits") Is Nothing Then
            Return True
        End If

        For i = 0 To ds.Tables.Item("MeasurementUnits").Rows.Count - 1
            mname = ds.Tables.Item("MeasurementUnits").Rows(i).Item("MeasurementUnitName")
            mplural = ds.Tables.Item("MeasurementUnits").Rows(i).Item("MeasurementUnitPlural")
            ' This is the value RecipeIngredients.MeasurementUnitId holds before remapping.
            importid = ds.Tables.Item("MeasurementUnits").Rows(i).Item("MeasurementUnits.MeasurementUnitId")
            found = False
            For Each curmunit In MeasurementUnit.measurementunitlist
                If mname = curmunit.measurementunitname Or mplural = curmunit.measurementunitname Or
                   mname = curmunit.measurementunitplural Or mplural = curmunit.measurementunitplural Then
                    found = True
                    ' Recorded before the early exit below, so a unit whose ids already agree can
                    ' still be the target of another unit's up or down link.
                    muids(importid) = curmunit.measurementunitid

                    If importid = curmunit.MeasurementUnitId Then Exit For
                    UpdateImportMMUs(importid, curmunit.measurementunitid)
                    Exit For
                End If
            Next

            If found = False Then
                tmpmunit = New MeasurementUnit
                tmpmunit.measurementunitname = mname
                tmpmunit.measurementunitplural = mplural

                strqty = ds.Tables.Item("MeasurementUnits").Rows(i).Item("SourceQtyUp").ToString()
                ' Each of the four conversion quantities is read as text and passed through
                ' DecimalToFraction before it is stored.
                tmpmunit.SourceQtyUp = DecimalToFraction(strqty)
                strqty = ds.Tables.Item("MeasurementUnits").Rows(i).Item("TargetQtyUp").ToString()
                tmpmunit.TargetQtyUp = DecimalToFraction(strqty)
                strqty = ds.Tables.Item("MeasurementUnits").Rows(i).Item("SourceQtyDown").ToString()
                tmpmunit.SourceQtyDown = DecimalToFraction(strqty)
                strqty = ds.Tables.Item("MeasurementUnits").Rows(i).Item("TargetQtyDown").ToString()
                tmpmunit.TargetQtyDown = DecimalToFraction(strqty)

                newid = tmpmunit.InsertNewMeasurementUnit()
                importreport.Add("Measurement Unit " & mname & " imported.")
                muids(importid) = newid
                ' Only inserted units are revisited for links; matched units keep their local
                ' links.
                newunits.Add(i, tmpmunit)

                UpdateImportMMUs(importid, newid)
            End If
        Next

        ' The up and down units are linked once every archive unit has its local id. -1, or a
        ' unit the archive does not carry, leaves the link empty.
        For Each nu In newunits
            Dim r As DataRow = ds.Tables.Item("MeasurementUnits").Rows(nu.Key)
            If muids.ContainsKey(r.Item("MuUp")) Then nu.Value.muupid = muids(r.Item("MuUp"))
            If muids.ContainsKey(r.Item("MuDown")) Then nu.Value.mudownid = muids(r.Item("MuDown"))
            ' Saves the links onto the unit already inserted in the first pass.
            nu.Value.UpdateExistingMeasurementUnit()
        Next

        Return True

    End Function

    ''' <summary>
    ''' Recipes whose name matches an existing recipe, trimmed and ignoring case, are skipped and
    ''' reported. All imported recipes go into the single imported category.
    ''' </summary>
    Private Function AddRecipes()
        ' recipeid is the archive id, used to pick this recipe's rows from RecipeIngredients and
        ' RecipeMethods; newid ends up as the local id.
        Dim i, newid, catid, recipeid As Integer
        Dim rname As String
        Dim rc As RecipeNames
        Dim cmd As OleDb.OleDbCommand

        AddRecipes = False
        catid = AddCategory()
        ' Without a category no recipe is inserted and the import stops.
        If catid = -1 Then Return False
        For i = 0 To ds.Tables.Item("Recipes").Rows.Count - 1
            rname = ds.Tables.Item("Recipes").Rows(i).Item("RecipeName")
            recipeid = ds.Tables.Item("Recipes").Rows(i).Item("Recipes.RecipeId")

            found = False
            ' check whether recipe already exists
            For Each rc In RecipeNames.recipenamelist
                ' For example, archive "  Apple Pie " matches local "apple pie" and is skipped.
                If rname.Trim.ToLower = rc.recipename.Trim.ToLower Then
                    found = True
                    importreport.Add("Recipe " & rname & " not imported - already in database.")
                    Exit For
                End If
            Next

            If found = False Then
                ' A fresh header is built in mr.re for each imported recipe; the ingredient,
                ' method and image steps below all read it.
                mr.re.recipeheader = New Recipes.RecipeHead
                ' Holds the archive id until AddRecipeIngredients or AddRecipeMethods set it to
                ' newid.
                mr.re.recipeheader.recipeid = recipeid
                mr.re.recipeheader.recipename = rname
                mr.re.recipeheader.frequency = ds.Tables.Item("Recipes").Rows(i).Item("Frequency")
                mr.re.recipeheader.lastused = ds.Tables.Item("Recipes").Rows(i).Item("LastUsed")
                ' WriteXml leaves out null values, so the column is missing when no recipe has notes.
                If ds.Tables.Item("Recipes").Columns.Contains("UserInfo") AndAlso Not ds.Tables.Item("Recipes").Rows(i).Item("UserInfo") Is DBNull.Value Then
                    mr.re.recipeheader.userinfo = ds.Tables.Item("Recipes").Rows(i).Item("UserInfo")
                End If
                ' -1 people in the archive is stored as 0.
                If ds.Tables.Item("Recipes").Rows(i).Item("NumberOfPeople") = -1 Then
                    mr.re.recipeheader.numberofpeople = 0
                Else
                    mr.re.recipeheader.numberofpeople = ds.Tables.Item("Recipes").Rows(i).Item("NumberOfPeople")
                End If
                mr.re.recipeheader.preparationtime = ds.Tables.Item("Recipes").Rows(i).Item("PreparationTime")
                mr.re.recipeheader.cookingtime = ds.Tables.Item("Recipes").Rows(i).Item("CookingTime")
                mr.re.recipeheader.minstandingtime = ds.Tables.Item("Recipes").Rows(i).Item("MinStandingTime")
                mr.re.recipeheader.maxstandingtime = ds.Tables.Item("Recipes").Rows(i).Item("MaxStandingTime")
                If ds.Tables.Item("Recipes").Rows(i).Item("ImageSource") = "-1" Then
                    mr.re.recipeheader.imagesource = Nothing
                Else
                    mr.re.recipeheader.ImageSource = ds.Tables.Item("Recipes").Rows(i).Item("ImageSource")
                End If
                If ds.Tables.Item("Recipes").Rows(i).Item("HardCopyLocation") = "-1" Then
                    mr.re.recipeheader.hardcopylocation = Nothing
                Else
                    mr.re.recipeheader.HardCopyLocation = ds.Tables.Item("Recipes").Rows(i).Item("HardCopyLocation")
                End If

                ' insert the new recipe header
                newid = mr.re.InsertRecipeHeader()
                importreport.Add("Recipe " & rname & " imported.")

                ' get new recipe id
                cmd = New OleDb.OleDbCommand("GetRecipeId", DbCommon.conn)
                cmd.Parameters.AddWithValue("@Recipe Name", mr.re.recipeheader.recipename)
                cmd.CommandType = CommandType.StoredProcedure
                ' The local id is read back by the name just inserted, and this value replaces the
                ' one InsertRecipeHeader returned.
                DbCommon.rdr = cmd.ExecuteReader()
                DbCommon.rdr.Read()
                newid = DbCommon.rdr("RecipeId")
                DbCommon.rdr.Close()

                ' insert category
                If InsertRecipeCategory(newid, catid) = False Then Return False

                ' add ingredients
                If AddRecipeIngredients(recipeid, newid) = False Then Return False

                ' add methods
                If AddRecipeMethods(recipeid, newid) = False Then Return False

                ' copy recipe image
                If AddRecipeImage() = False Then Return False

                ' add recipe name to lists
                ReadRecipeNameList()
                ' Each recipe is listed under the category id that AddCategory found or created.
                AddMenuRecipes("", "Imported Recipes", catid)
                totrecipesimported = totrecipesimported + 1
                ' A blank report line separates one recipe's entries from the next.
                importreport.Add(" ")
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Copies the recipe's image from the archive's RecipeImages folder into the image directory.
    ''' Only the file name of imagesource is used, both for the zip entry and for the saved file.
    ''' </summary>
    Private Function AddRecipeImage() As Boolean
        Dim savefilename As String
        Dim imagefile As String
        Dim recimage As New IO.MemoryStream()

        AddRecipeImage = False
        ' A recipe without an image needs nothing copied.
        If mr.re.recipeheader.imagesource Is Nothing Then Return True
        ' For example, imagesource "C:\pics\pie.jpg" looks up the archive entry
        ' "RecipeImages\pie.jpg" and saves to imagedirectory & "pie.jpg".
        imagefile = Path.GetFileName(mr.re.recipeheader.imagesource)

        Try
            ' The archive is opened again for each image, from the same path ImportRecipe read.
            Using zip1 As ZipFile = ZipFile.Read(fname.Text)
                Dim e1 As ZipEntry = zip1("RecipeImages\" & imagefile)
                e1.Extract(recimage)
            End Using
        Catch ex As Exception
            importreport.Add("Image " & imagefile & " not found. " & ex.Message)
            ' The recipe is in; a missing image does not stop the recipes after it.
            Return True
        End Try

        savefilename = DbCommon.imagedirectory & imagefile
        If IO.File.Exists(savefilename) Then
            If MsgBox("Image " & imagefile & " already in RecipeImage folder." _
                    & Chr(13) & "Do you want to overwite it?", vbYesNo _
                    , "Duplicate Image name") = MsgBoxResult.No Then
                ' Declining keeps the existing file and still counts as success, so the import
                ' continues.
                Return True
            End If
        End If

        ' save the image in the mwdata directory
        recimage.Position = 0
        ' IO.File.Create replaces any existing file, which the prompt above has allowed.
        Using file As System.IO.FileStream = IO.File.Create(savefilename)
            recimage.WriteTo(file)
            file.Flush()
            file.Close()
        End Using
        importreport.Add("Image " & imagefile & " saved. ")
        AddRecipeImage = True

    End Function

    ''' <summary>
    ''' Collects the archive rows whose RecipeId equals recipeid into a new list and inserts them
    ''' under the new recipe. IngredientId and MeasurementUnitId already hold local ids here,
    ''' because ImportRecipe runs AddMeasurementUnits and AddIngredients before AddRecipes.
    ''' </summary>
    Private Function AddRecipeIngredients(recipeid As Integer, newid As Integer) As Boolean

        Dim i, impid As Integer
        Dim tmpqty As String
        Dim ring As Recipes.RecipeIngredient

        AddRecipeIngredients = False
        ' A new list for each recipe, so rows of the previous recipe are not inserted again.
        mr.re.recipeingredientlist = New ObservableCollection(Of Recipes.RecipeIngredient)
        If ds.Tables.Item("RecipeIngredients") Is Nothing Then
            Return True
        End If

        For i = 0 To ds.Tables.Item("RecipeIngredients").Rows.Count - 1
            impid = ds.Tables.Item("RecipeIngredients").Rows(i).Item("RecipeIngredients.RecipeId")

            If impid = recipeid Then
                ring = New Recipes.RecipeIngredient
                mr.re.recipeheader.recipeid = newid
                ' Placeholder text; the ingredient is carried by its id.
                ring.ingredientname = "Imported Ingredient"
                ring.ingredientid = ds.Tables.Item("RecipeIngredients").Rows(i).Item("IngredientId")
                tmpqty = ds.Tables.Item("RecipeIngredients").Rows(i).Item("Quantity").ToString()
                ' The archive quantity is read as text and converted with DecimalToFraction.
                ring.quantity = DecimalToFraction(tmpqty)
                ' -1 (or no value) in the archive is stored as unit id 0.
                If ds.Tables.Item("RecipeIngredients").Rows(i).Item("MeasurementUnitId") Is DBNull.Value OrElse ds.Tables.Item("RecipeIngredients").Rows(i).Item("MeasurementUnitId") = -1 Then
                    ring.measurementunitid = 0
                Else
                    ring.MeasurementUnitId = ds.Tables.Item("RecipeIngredients").Rows(i).Item("MeasurementUnitId")
                End If
                If ds.Tables.Item("RecipeIngredients").Rows(i).Item("Preparation") = "-1 " Then
                    ring.preparation = Nothing
                Else
                    ring.preparation = ds.Tables.Item("RecipeIngredients").Rows(i).Item("Preparation")
                End If
                ring.pluralind = ds.Tables.Item("RecipeIngredients").Rows(i).Item("PluralInd")
                ring.measurementplural = ds.Tables.Item("RecipeIngredients").Rows(i).Item("Measurementplural")
                mr.re.recipeingredientlist.Add(ring)
            End If
        Next
        ' The whole list is inserted in one call after the loop, also when it is empty.
        mr.re.InsertRecipeIngredients()
        importreport.Add(mr.re.recipeingredientlist.Count.ToString & " Ingredient(s) in recipe.")
        Return True


    End Function

    ''' <summary>
    ''' Same filtering as AddRecipeIngredients, applied to RecipeMethods: rows whose RecipeId equals
    ''' the archive recipeid are collected and inserted under the new recipe.
    ''' </summary>
    Private Function AddRecipeMethods(recipeid As Integer, newid As Integer) As Boolean

        Dim j, impid As Integer
        Dim rm As Recipes.RecipeMethod
        AddRecipeMethods = False

        ' A new list for each recipe, so earlier methods are not inserted again.
        mr.re.recipemethodlist = New ObservableCollection(Of Recipes.RecipeMethod)
        If ds.Tables.Item("RecipeMethods") Is Nothing Then
            Return True
        End If

        For j = 0 To ds.Tables.Item("RecipeMethods").Rows.Count - 1
            impid = ds.Tables.Item("RecipeMethods").Rows(j).Item("RecipeMethods.RecipeId")
            If impid = recipeid Then
                rm = New Recipes.RecipeMethod
                mr.re.recipeheader.recipeid = newid
                rm.preparationtime = ds.Tables.Item("RecipeMethods").Rows(j).Item("PreparationTime")
                rm.cookingtime = ds.Tables.Item("RecipeMethods").Rows(j).Item("MinStandingTime")
                rm.maxstandingtime = ds.Tables.Item("RecipeMethods").Rows(j).Item("MaxStandingTime")
                ' The archive sequence number keeps the steps in their order.
                rm.methodsequence = ds.Tables.Item("RecipeMethods").Rows(j).Item("MethodSequence")
                rm.description = ds.Tables.Item("RecipeMethods").Rows(j).Item("Description")
                mr.re.recipemethodlist.Add(rm)
            End If
        Next
        mr.re.InsertRecipeMethods()
        importreport.Add(mr.re.recipemethodlist.Count.ToString & " Method(s) in recipe.")
        Return True

    End Function

    ''' <summary>
    ''' Reads Recipes.Xml from the zip named in fname into a fresh ds, then runs the three Add steps
    ''' in order, stopping at the first that returns False. Progress lines collect in importreport,
    ''' which ProccessImports copies into updatelist afterwards.
    ''' </summary>
    Private Sub ImportRecipe()

        rmessages.Text = ""
        totrecipesimported = 0
        ds = New DataSet
        importreport.Clear()
        Dim tmpstream1 As New MemoryStream
        ' First report line, stamped with today's date.
        importreport.Add("Importing recipes on " & Today())

        ' read recipes.xml file from  recipes.zip file
        Try
            Using zip1 As ZipFile = ZipFile.Read(fname.Text)
                ' A missing entry or an unreadable archive ends in the Catch below, which reports
                ' it and stops the import before ds is touched.
                Dim e1 As ZipEntry = zip1("Recipes.Xml")
                ' extract directly into the  stream.
                e1.Extract(tmpstream1)
            End Using
        Catch ex As Exception
            rmessages.Text = "File not found. " & ex.Message
            Beep()
            Exit Sub
        End Try

        ' load the recipes file into a dataset
        tmpstream1.Position = 0
        ' ReadXml builds tables from the XML itself, so a table the archive lacks is Nothing in
        ' ds.Tables, which each Add step checks before reading it.
        ds.ReadXml(tmpstream1)
        ' The archive ids stay as the rows' Original version, which UpdateImportIngs and
        ' UpdateImportMMUs match on.
        ds.AcceptChanges()

        ' Units and ingredients must be remapped before AddRecipes copies RecipeIngredients rows;
        ' otherwise the archive ids would be stored as they are.
        If Not AddMeasurementUnits() Then Exit Sub
        If Not AddIngredients() Then Exit Sub
        If Not AddRecipes() Then Exit Sub

        If totrecipesimported > 0 Then
            importreport.Add(totrecipesimported.ToString & " Recipe(s) imported.")
            importreport.Add("Imported Recipes are in the ImportedRecipes Category")
        End If
        ' This message is also shown when recipes were skipped as duplicates; the details are in
        ' the report list.
        rmessages.Text = "XML file successfully imported"

    End Sub

    ''' <summary>
    ''' Inserts a top-level "Imported Recipes" category (parent DBNull), reads its id back by name
    ''' and adds it to categorieslist, so later AddCategory calls find it instead of inserting
    ''' again. Returns -1 unless the insert reports exactly one row.
    ''' </summary>
    Function InsertNewCategory() As Integer
        Dim cat1 As New Recipes.Categories
        Dim cmd As OleDb.OleDbCommand
        Dim catid As Integer = -1

        cat1.categoriesname = "Imported Recipes"
        cat1.isexpanded = True

        cmd = New OleDb.OleDbCommand("InsertNewCategory", DbCommon.conn)
        cmd.Parameters.AddWithValue("@Name", cat1.categoriesname)
        cmd.Parameters.AddWithValue("@Is Expanded", "0")
        cmd.Parameters.AddWithValue("@Parent Category", System.DBNull.Value)
        cmd.CommandType = CommandType.StoredProcedure
        If cmd.ExecuteNonQuery() = 1 Then
            ' get category id
            cmd = New OleDb.OleDbCommand("GetCategoryId", DbCommon.conn)
            cmd.Parameters.AddWithValue("@Name", cat1.categoriesname)
            cmd.CommandType = CommandType.StoredProcedure
            DbCommon.rdr = cmd.ExecuteReader()
            DbCommon.rdr.Read()
            cat1.categoriesid = DbCommon.rdr("CategoriesId")
            DbCommon.rdr.Close()
            ' Adding to the in-memory list is what lets AddCategory reuse this category on the
            ' next import.
            Recipes.categorieslist.Add(cat1)
            cat1.parent = -1

            AddMenuItem("", "Imported Recipes", cat1.categoriesid)
            Return cat1.categoriesid
        End If
        Return catid

    End Function

    ''' <summary>
    ''' Links the new recipe to the import category; True only when exactly one row was inserted.
    ''' </summary>
    Private Function InsertRecipeCategory(recipeid As Integer, catid As Integer) As Boolean
        Dim cmd As OleDb.OleDbCommand
        Dim rstat As Integer

        cmd = New OleDb.OleDbCommand("InsertRecipeCategories", DbCommon.conn)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Recipe Id", recipeid)
        cmd.Parameters.AddWithValue("@Categories Id", catid)
        rstat = cmd.ExecuteNonQuery()
        If rstat <> 1 Then Return False

        Return True


    End Function

    ''' <summary>
    ''' Rewrites every RecipeIngredients row that uses the archive ingredient id to the local id.
    ''' Rows are matched on the id read from the archive, so a row is rewritten once.
    ''' </summary>
    Private Sub UpdateImportIngs(importid As Integer, newid As Integer)

        ' Example: with archive 5 mapped to local 7 and archive 7 mapped to local 9, a row first
        ' rewritten from 5 to 7 still has Original 5, so the second call leaves it at 7.
        Dim j As Integer

        For j = 0 To ds.Tables.Item("RecipeIngredients").Rows.Count - 1
            If ds.Tables.Item("RecipeIngredients").Rows(j).Item("IngredientId", DataRowVersion.Original) = importid Then
                ds.Tables.Item("RecipeIngredients").Rows(j).Item("IngredientId") = newid
            End If
        Next

    End Sub

    ''' <summary>
    ''' Same remapping as UpdateImportIngs for the MeasurementUnitId column, again compared with the
    ''' Original value read from the archive.
    ''' </summary>
    Private Sub UpdateImportMMUs(importid As Integer, newid As Integer)

        Dim j As Integer
        For j = 0 To ds.Tables.Item("RecipeIngredients").Rows.Count - 1
            ' Rows with no unit are skipped, since they have no id to compare.
            If ds.Tables.Item("RecipeIngredients").Rows(j).Item("MeasurementUnitId") IsNot DBNull.Value Then
                If ds.Tables.Item("RecipeIngredients").Rows(j).Item("MeasurementUnitId", DataRowVersion.Original) = importid Then
                    ds.Tables.Item("RecipeIngredients").Rows(j).Item("MeasurementUnitId") = newid
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Rewrites RecipeId from importid to newid in both RecipeIngredients and RecipeMethods,
    ''' comparing current values rather than Original ones.
    ''' </summary>
    Private Sub UpdateRecipeIds(importid As Integer, newid As Integer)

        Dim j, k As Integer
        For j = 0 To ds.Tables.Item("RecipeIngredients").Rows.Count - 1
            If ds.Tables.Item("RecipeIngredients").Rows(j).Item("RecipeId") = importid Then
                ds.Tables.Item("RecipeIngredients").Rows(j).Item("RecipeId") = newid
            End If
        Next
        For k = 0 To ds.Tables.Item("RecipeMethods").Rows.Count - 1
            If ds.Tables.Item("RecipeMethods").Rows(k).Item("RecipeId") = importid Then
                ds.Tables.Item("RecipeMethods").Rows(k).Item("RecipeId") = newid
            End If
        Next

    End Sub

    ''' <summary>
    ''' Clears the recipe fields, opens the editor panels, then parses header, ingredients and
    ''' methods from html in that order, because each parser starts from the cursors the previous
    ''' one left. On success it binds mw's views to the new lists and closes this window; a parser
    ''' returning False leaves the window open.
    ''' </summary>
    Public Function BOBuildRecord() As Boolean

        mr.InitRecipeFields()
        SetRecipeExpanders()
        BOBuildRecord = False
        mr.re.recipeheader = New Recipes.RecipeHead

        If BOBuildHeader() = False Then Exit Function
        If BOBuildIngredients() = False Then Exit Function
        If BOBuildMethods() = False Then Exit Function

        ' Each view is cleared and then pointed at the newly built collection or header.
        mw.methods.ItemsSource = Nothing
        mw.methods.ItemsSource = mr.re.recipemethodlist
        mw.ingrgrid.itemssource = Nothing
        mw.ingrgrid.itemssource = mr.re.recipeingredientlist
        mw.maintrecipe.datacontext = Nothing
        mw.maintrecipe.datacontext = mr.re.recipeheader
        ' Runs after binding, since it outlines cells of mw.ingrgrid by their row index in
        ' recipeingredientlist.
        MarkErrorRed()
        datahaschanged = True
        Me.Close()
        Return True


    End Function

    ''' <summary>
    ''' Reads the recipe name, the serving count and the total time from html, moving htmlptr
    ''' forward so each search starts after the previous one.
    ''' </summary>
    Private Function BOBuildHeader() As Boolean

        Dim tmphours As String = "0"
        Dim tmpmins As String = "0"
        BOBuildHeader = False

        ' get the recipe name
        tmpptr = html.IndexOf("<h1 class=""fn"" style=""margin-bottom: 9px; float: left;"">", htmlptr)
        ' Without a name nothing else is read and the whole build stops.
        If tmpptr = -1 Then
            rmessages.Text = "No Recipe name found"
            Return False
        End If
        htmlptr = html.IndexOf("</h1>", tmpptr)
        ' 56 is the length of the h1 opening tag searched for, so the name starts right after it.
        mr.re.recipeheader.recipename = Trim(html.Substring(tmpptr + 56, htmlptr - tmpptr - 56))
        ' Names are cut to at most 50 characters.
        mr.re.recipeheader.recipename = mr.re.recipeheader.recipename.Substring(0, Math.Min(mr.re.recipeheader.recipename.Length, 50))

        'get serves
        tmpptr = html.IndexOf("<b>Yield:", htmlptr)
        If Not tmpptr = -1 Then
            ' Skips the 9 characters of "<b>Yield:".
            tmpptr = tmpptr + 9
            htmlptr = html.IndexOf("</b>", tmpptr)
            Do While tmpptr < htmlptr And html.Substring(tmpptr, 1) = " "
                tmpptr = tmpptr + 1
            Loop
            ' Example "<b>Yield: 4 servings</b>": leading spaces are skipped and the text up to
            ' the next space gives "4". A non-numeric yield leaves numberofpeople unchanged.
            tmpptr2 = html.IndexOf(" ", tmpptr)
            If tmpptr2 < htmlptr Then
                tmpstring = Trim(html.Substring(tmpptr, tmpptr2 - tmpptr))
            Else
                tmpstring = Trim(html.Substring(tmpptr, htmlptr - tmpptr))
            End If
            If IsNumeric(tmpstring) Then mr.re.recipeheader.numberofpeople = CInt(tmpstring)
        End If

        tmpptr = html.IndexOf("Total Time:", htmlptr)
        If Not tmpptr = -1 Then
            ' Skips the 11 characters of "Total Time:" and one character more.
            tmpptr = tmpptr + 12
            htmlptr = html.IndexOf("<span class", tmpptr)
            tmpstring = Trim(html.Substring(tmpptr, htmlptr - tmpptr))
            tmpptr2 = tmpstring.IndexOf(" ", 0)
            If tmpptr2 > -1 AndAlso tmpptr2 < tmpstring.Length - 1 Then
                tmpstring2 = Trim(tmpstring.Substring(0, tmpptr2))
                ' Example "1 hour, 20 mins": tmpstring2 is "1", the next four letters are "hour",
                ' the comma is at 6, and the minutes run from 8 to the space at 10, giving "20"
                ' and 80 minutes. "45 mins" does not say "hour", so tmpmins becomes "45".
                If tmpstring.Substring(tmpptr2 + 1, 4) = "hour" Then
                    tmphours = Trim(tmpstring2)
                    tmpptr2 = tmpstring.IndexOf(",", tmpptr2)
                    If tmpptr2 > -1 And tmpptr2 < tmpstring.Length - 1 Then
                        tmpptr = tmpstring.IndexOf(" ", tmpptr2 + 2)
                        tmpmins = Trim(tmpstring.Substring(tmpptr2 + 2, tmpptr - tmpptr2 - 2))
                    End If
                Else
                    tmpmins = Trim(tmpstring2)
                End If
            End If
        End If

        ' Hours and minutes start at "0", so a page without a total time stores 0.
        mr.re.recipeheader.cookingtime = CDbl(tmphours) * 60 + CDbl(tmpmins)

        Return True

    End Function

    ''' <summary>
    ''' Finds the span ending in the 6 characters `3px;"&gt;` after the amount, looks its text up in
    ''' the local ingredient list and then the translation table, and otherwise names the ingredient
    ''' "Error - " plus the text, which MarkErrorRed outlines in red. The text between that span's
    ''' end and the next &lt;/span&gt;, skipping 8 characters, is the preparation.
    ''' </summary>
    Private Sub BOBuildIngr(ri As Recipes.RecipeIngredient)
        Dim td As New DbCommon.returndata

        tmpptr = html.IndexOf("3px;"">", endmu)
        If tmpptr <> -1 Then
            tmpptr2 = html.IndexOf("</span>", tmpptr)
            td.searchstring = Trim(html.Substring(tmpptr + 6, tmpptr2 - tmpptr - 6))
        End If

        ' get the ingredient
        ingredientrec.IsIngredientInList(td)
        If td.index <> -1 Then
            ri.ingredientid = Ingredient.ingredientlist.Item(td.index).ingredientid
            ri.pluralind = td.plural
            ri.ingredientname = td.searchstring
        Else
            If Not Me.CheckTranslate(td.searchstring, ri.ingredientid,
              ri.ingredientname, ri.pluralind, "Ingredient") Then
                ri.ingredientname = "Error - " & td.searchstring
            End If
        End If

        ' The tmpptr left here is where BOBuildIngredients starts looking for the next amount
        ' span.
        tmpptr = html.IndexOf("</span>", tmpptr2 + 1)
        ri.preparation = Trim(html.Substring(tmpptr2 + 8, tmpptr - tmpptr2 - 8))

    End Sub

    ''' <summary>
    ''' Walks the amount spans of the ingredient table; for each row the amount text is split into
    ''' quantity and unit and BOBuildIngr reads the name and preparation that follow it.
    ''' </summary>
    Private Function BOBuildIngredients() As Boolean

        Dim ri As Recipes.RecipeIngredient
        Dim endingredients As Integer

        BOBuildIngredients = False
        tmpptr = html.IndexOf("div class=""ingredientbox", htmlptr)
        ' 21 is the length of this amount opening tag, used below to reach its text.
        tmpptr = html.IndexOf("<span class=""amount"">", tmpptr)
        ' The ingredients end at the first table close after the first amount span.
        endingredients = html.IndexOf("</table>", tmpptr)

        mr.re.recipeingredientlist = New ObservableCollection(Of Recipes.RecipeIngredient)
        ' Reset so the loop test passes on entry; inside the loop it holds the position of each
        ' row's </td>.
        htmlptr = 0

        ' while <span is found
        Do While tmpptr > -1 And htmlptr < endingredients
            endmu = html.IndexOf("</span>", tmpptr)
            ' looking for end of <td></td>
            htmlptr = html.IndexOf("</td>", endmu)
            If htmlptr < endingredients Then
                ri = New Recipes.RecipeIngredient

                ' Amount text between the opening tag and its </span>. An empty amount skips
                ' quantity and unit parsing, but the ingredient is still read.
                tmpstring = html.Substring(tmpptr + 21, endmu - tmpptr - 21)
                tmpstring = Trim(tmpstring)
                If Not tmpstring = "" And htmlptr < endingredients Then
                    BOIngredientSplit(ri)
                End If
                BOBuildIngr(ri)
                mr.re.recipeingredientlist.Add(ri)
            End If
            ' Searches on from where BOBuildIngr left tmpptr, which is past the current row.
            tmpptr = html.IndexOf("<span class=""amount"">", tmpptr)
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Takes all amount text after the quantity, from where BOBuildQty left tmpptr, as the unit;
    ''' for "1 1/2 cups" tmpptr is 5 and the unit is "cups". An unknown unit is tried in the
    ''' translation table, and failing that it is stored with an "E " prefix for MarkErrorRed.
    ''' </summary>
    Private Sub BOBuildMU(ri As Recipes.RecipeIngredient)
        Dim td As New DbCommon.returndata

        ' Length of the amount text; when tmpptr already equals it, no unit text remains.
        tmpptr3 = Trim(tmpstring.Length)
        If tmpptr <> tmpptr3 Then
            td.searchstring = Trim(tmpstring.Substring(tmpptr, tmpptr3 - tmpptr))
            MeasurementUnit.IsMeasurementUnitInList(td)
            ' get the measurement
            If td.index = -1 Then
                If Me.CheckTranslate(td.searchstring, ri.MeasurementUnitId,
                  ri.MeasurementUnitName, ri.MeasurementPlural, "Measurement Unit") Then
                    tmpptr = tmpptr2
                Else
                    ri.MeasurementUnitName = "E " & td.searchstring
                End If
            ElseIf Not td.index = -1 Then
                ri.MeasurementUnitId =
                  MeasurementUnit.measurementunitlist.Item(td.index).MeasurementUnitId
                ri.MeasurementUnitName = td.searchstring
                ri.MeasurementPlural = td.plural
                tmpptr = tmpptr2
            End If

        End If

    End Sub

    ''' <summary>
    ''' Splits the amount text into a whole number and an optional fraction, leaving tmpptr at the
    ''' unit text. For example, "1 1/2 cups" gives "1 ½" with the single-character fraction from
    ''' fractiontable, and tmpptr = 5. "2" alone gives "2" and tmpptr = 1, which equals the length,
    ''' so no unit is read.
    ''' </summary>
    Private Function BOBuildQty() As String

        Dim q As String = ""
        tmpptr = tmpstring.IndexOf(" ", 0)
        ' Without a space the whole text is the candidate number.
        If tmpptr = -1 Then tmpptr = tmpstring.Length - 1

        tmpstring2 = tmpstring.Substring(0, tmpptr + 1)
        If IsNumeric(tmpstring2) Then
            q = tmpstring2
            tmpptr = tmpptr + 1
        Else
            ' A non-numeric first word restarts at 0; for "pinch" nothing is numeric, no "/"
            ' appears, the quantity is empty and BOBuildMU reads "pinch" as the unit.
            tmpptr = 0
        End If

        tmpptr3 = tmpstring.IndexOf(" ", tmpptr)
        If tmpptr3 = -1 Then tmpptr3 = tmpstring.Length - 1

        tmpstring2 = Trim(tmpstring.Substring(tmpptr, tmpptr3 + 1 - tmpptr))
        ' Only a word containing "/" is treated as a fraction; ConvertFractions swaps in the
        ' single-character form when fractiontable has one.
        If tmpstring2.IndexOf("/", 0) > -1 Then
            Me.ConvertFractions(tmpstring2)
            q = Trim(q) & " " & tmpstring2
            tmpptr = tmpptr3
        End If

        Return q

    End Function

    ''' <summary>
    ''' BOBuildMU depends on the tmpptr that BOBuildQty leaves, so the two must run in this order.
    ''' </summary>
    Private Sub BOIngredientSplit(ri As Recipes.RecipeIngredient)

        ri.Quantity = BOBuildQty()
        BOBuildMU(ri)

    End Sub

    ''' <summary>
    ''' Makes each non-empty &lt;p&gt;…&lt;/p&gt; before the first &lt;/div&gt; after the opening
    ''' paragraph a method step, with &amp;deg; turned into a degree sign. The search starts from
    ''' htmlptr as BOBuildIngredients left it.
    ''' </summary>
    Private Function BOBuildMethods() As Boolean

        Dim rm As Recipes.RecipeMethod
        Dim endmethods As Integer

        BOBuildMethods = False
        tmpptr = html.IndexOf("<h2>How to Prepare", htmlptr)
        tmpptr = html.IndexOf("<p>", htmlptr)
        endmethods = html.IndexOf("</div>", tmpptr)

        mr.re.recipemethodlist = New ObservableCollection(Of Recipes.RecipeMethod)
        Do While tmpptr > -1 And Not htmlptr = -1 And htmlptr < endmethods
            htmlptr = html.IndexOf("</p>", tmpptr)
            If htmlptr < endmethods And htmlptr > -1 Then
                ' 3 skips "<p>".
                tmpstring = html.Substring(tmpptr + 3, htmlptr - tmpptr - 3)
                tmpstring = Trim(tmpstring)
                tmpstring = tmpstring.Replace("&deg;", "°")
                If Not tmpstring = "" Then
                    rm = New Recipes.RecipeMethod
                    rm.description = Trim(tmpstring)
                    mr.re.recipemethodlist.Add(rm)
                End If

                ' Next paragraph after the one just closed; once htmlptr passes endmethods the
                ' loop ends.
                tmpptr = html.IndexOf("<p>", htmlptr)
            End If
        Loop

        Return True

    End Function
    ''' <summary>
    ''' Same sequence as BOBuildRecord, using the BR parsers: clear, parse header, ingredients and
    ''' methods in order, then bind mw's views and close; any parser returning False leaves the
    ''' window open.
    ''' </summary>
    Function BRBuildRecord() As Boolean
        mr.InitRecipeFields()
        SetRecipeExpanders()
        BRBuildRecord = False

        mr.re.recipeheader = New Recipes.RecipeHead

        If BRBuildHeader() = False Then Exit Function
        If BRBuildIngredients() = False Then Exit Function
        If BRBuildMethods() = False Then Exit Function

        mw.methods.ItemsSource = Nothing
        mw.methods.ItemsSource = mr.re.recipemethodlist
        mw.ingrgrid.itemssource = Nothing
        mw.ingrgrid.itemssource = mr.re.recipeingredientlist
        mw.maintrecipe.datacontext = Nothing
        mw.maintrecipe.datacontext = mr.re.recipeheader
        MarkErrorRed()
        datahaschanged = True
        Me.Close()

        Return True


    End Function

    ''' <summary>
    ''' Takes the recipe name from &lt;title&gt;, then the serving count and a preparation-time
    ''' label, moving htmlptr forward as it goes.
    ''' </summary>
    Private Function BRBuildHeader() As Boolean

        BRBuildHeader = False
        ' get the recipe name
        tmpptr = html.IndexOf("<title>", htmlptr)
        If tmpptr = -1 Then
            rmessages.Text = "No Recipe name found"
            Return False
        End If
        htmlptr = html.IndexOf("</title>", tmpptr)
        ' 7 skips "<title>"; the name is cut to 50 characters below.
        mr.re.recipeheader.recipename = Trim(html.Substring(tmpptr + 7, htmlptr - tmpptr - 7))
        mr.re.recipeheader.recipename = mr.re.recipeheader.recipename.Substring(0, Math.Min(mr.re.recipeheader.recipename.Length, 50))

        ' 24 is the length of "<strong>Serves</strong>:", used below to reach the count.
        tmpptr = html.IndexOf("<strong>Serves</strong>:", tmpptr)
        If Not tmpptr = -1 Then
            htmlptr = html.IndexOf("/p", tmpptr)
            ' only works for wholenumber max number of people
            tmpptr2 = html.IndexOf("-", tmpptr)
            ' Example "<strong>Serves</strong>: 4-6</p>" gives "4". Without a dash the text runs
            ' up to "/p" minus one character, which drops the "<", so " 6</p>" gives "6".
            If tmpptr2 < htmlptr Then
                tmpstring = Trim(html.Substring(tmpptr + 24, tmpptr2 - tmpptr - 24))
            Else
                tmpstring = Trim(html.Substring(tmpptr + 24, htmlptr - tmpptr - 25))
            End If
            If IsNumeric(tmpstring) Then mr.re.recipeheader.numberofpeople = CInt(tmpstring)
        End If

        tmpptr = html.IndexOf("<strong>Preparation time", htmlptr)
        If Not tmpptr = -1 Then
            htmlptr = html.IndexOf("/p", tmpptr)
            tmpstring = Trim(html.Substring(tmpptr + 34, htmlptr - tmpptr - 35))
            ' Each label maps to a fixed number of minutes; any other text leaves PreparationTime
            ' unset.
            Select Case tmpstring
                Case "15 minutes or less"
                    mr.re.recipeheader.PreparationTime = 15
                Case "15 to 30 minutes"
                    mr.re.recipeheader.PreparationTime = 22
                Case "more than 30 minutes"
                    mr.re.recipeheader.PreparationTime = 40
            End Select
        End If

        Return True

    End Function

    ''' <summary>
    ''' Splits each ingredient span (its opening tag is 25 characters) up to its &lt;/span&gt;.
    ''' Lines whose ingredient name contains &lt;strong&gt; are section headings and are dropped.
    ''' The loop ends when no further ingredient span follows.
    ''' </summary>
    Private Function BRBuildIngredients() As Boolean
        Dim ri As Recipes.RecipeIngredient

        BRBuildIngredients = False
        tmpptr = html.IndexOf("<span class=""ingredient"">", htmlptr)

        mr.re.recipeingredientlist = New ObservableCollection(Of Recipes.RecipeIngredient)
        Do While tmpptr > -1
            htmlptr = html.IndexOf("</span>", tmpptr)
            ri = New Recipes.RecipeIngredient
            ' 25 skips the opening ingredient span tag.
            tmpstring = html.Substring(tmpptr + 25, htmlptr - tmpptr - 25)
            tmpstring = Trim(tmpstring)
            If Not tmpstring = "" Then
                BRIngredientSplit(ri)

                ' don't add recipe headings to ingredient list
                If ri.ingredientname.IndexOf("<strong>", 0) = -1 Then
                    mr.re.recipeingredientlist.Add(ri)
                End If
            End If
            tmpptr = html.IndexOf("<span class=""ingredient"">", htmlptr)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Reads the ingredient name from tmpptr onward and the preparation after the first comma, then
    ''' resolves the name against the local list or the translation table, or marks it "Error - "
    ''' for MarkErrorRed.
    ''' </summary>
    Private Sub BRBuildIngr(ri As Recipes.RecipeIngredient)
        Dim td As New DbCommon.returndata

        ' With neither a quantity nor a unit, the name starts at the beginning of the line rather
        ' than at the first space BRBuildQty left in tmpptr.
        If ri.quantity = "" And ri.measurementunitname = "" Then
            tmpptr = 0
        End If

        ' Example "butter, softened" gives the name "butter" and the preparation "softened".
        tmpptr2 = tmpstring.IndexOf(",", tmpptr)
        If tmpptr2 = -1 Then
            td.searchstring = Trim(tmpstring.Substring(tmpptr))
        Else
            td.searchstring = Trim(tmpstring.Substring(tmpptr, tmpptr2 - tmpptr))
            ri.preparation = Trim(tmpstring.Substring(tmpptr2 + 1))

        End If
        ' get the ingredient
        ingredientrec.IsIngredientInList(td)
        If td.index <> -1 Then
            ri.ingredientid = Ingredient.ingredientlist.Item(td.index).ingredientid
            ri.pluralind = td.plural
            ri.ingredientname = td.searchstring
        Else
            If Not Me.CheckTranslate(td.searchstring, ri.ingredientid,
              ri.ingredientname, ri.pluralind, "Ingredient") Then
                ri.ingredientname = "Error - " & td.searchstring
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the word after tmpptr as the unit; "2 cups flour" gives "cups" and moves tmpptr to the
    ''' space at 6, so BRBuildIngr reads "flour". An unknown unit that the translation table also
    ''' lacks leaves tmpptr where it was, so the word stays part of the ingredient name.
    ''' </summary>
    Private Sub BRBuildMU(ri As Recipes.RecipeIngredient)
        Dim td As DbCommon.returndata

        ' No space after the unit word means no unit is read.
        tmpptr2 = tmpstring.IndexOf(" ", tmpptr + 1)
        If tmpptr2 <> -1 Then
            td = New DbCommon.returndata
            td.searchstring = Trim(tmpstring.Substring(tmpptr + 1, tmpptr2 - tmpptr - 1))
            MeasurementUnit.IsMeasurementUnitInList(td)
            ' get the measurement
            If td.index = -1 Then
                If Me.CheckTranslate(td.searchstring, ri.MeasurementUnitId,
                  ri.MeasurementUnitName, ri.MeasurementPlural, "Measurement Unit") Then
                    tmpptr = tmpptr2
                End If
            ElseIf Not td.index = -1 Then
                ri.MeasurementUnitId =
                MeasurementUnit.measurementunitlist.Item(td.index).MeasurementUnitId
                ri.MeasurementUnitName = td.searchstring
                ri.MeasurementPlural = td.plural
                tmpptr = tmpptr2
            End If

        End If

    End Sub

    ''' <summary>
    ''' Collects the digits before the first space, then a single-character fraction from
    ''' fractiontable that directly follows them, joined with a space. "2 cups flour" gives "2" and
    ''' leaves tmpptr at the space, index 1.
    ''' </summary>
    Private Function BRBuildQty() As String

        tmpptr = tmpstring.IndexOf(" ", 0)
        Dim qty As String = ""
        Dim i As Integer = 0
        Do While i < tmpptr And IsNumeric(tmpstring.Substring(i, 1))
            qty = qty & tmpstring.Substring(i, 1)
            i = i + 1
        Loop

        ' A character after the digits but still inside the first word is compared with the
        ' single-character fraction entries.
        If i < tmpptr Then
            Dim j As Integer
            For j = 1 To DbCommon.fractiontable.GetUpperBound(0)
                If DbCommon.fractiontable(j, 1).Length = 1 Then
                    If tmpstring.Substring(i, 1) = DbCommon.fractiontable(j, 1) Then
                        qty = qty & " " & tmpstring.Substring(i, 1)
                        Exit For
                    End If
                End If
            Next
        End If

        Return qty

    End Function

    ''' <summary>
    ''' Quantity, unit and name must run in this order, since each reads the tmpptr the one before
    ''' it left.
    ''' </summary>
    Private Sub BRIngredientSplit(ri As Recipes.RecipeIngredient)

        ri.Quantity = BRBuildQty()
        BRBuildMU(ri)
        BRBuildIngr(ri)

    End Sub

    ''' <summary>
    ''' Makes each &lt;li&gt;&lt;span&gt; … &lt;/span&gt;&lt;/li&gt; of the method list a step;
    ''' &lt;strong&gt; is dropped, its closing tag becomes a colon, and &amp;deg; becomes a degree
    ''' sign. The loop ends when no further item follows.
    ''' </summary>
    Private Function BRBuildMethods() As Boolean

        Dim rm As Recipes.RecipeMethod

        BRBuildMethods = False
        tmpptr = html.IndexOf("<ol class=""method instructions"">", htmlptr)
        tmpptr = html.IndexOf("<li><span>", tmpptr)

        mr.re.recipemethodlist = New ObservableCollection(Of Recipes.RecipeMethod)
        ' while <li is found
        Do While tmpptr > -1
            htmlptr = html.IndexOf("</span></li>", tmpptr)

            rm = New Recipes.RecipeMethod
            tmpstring = html.Substring(tmpptr + 10, htmlptr - tmpptr - 10)
            tmpstring = tmpstring.Replace("<strong>", "")
            ' A bold lead-in therefore reads as "Label: text".
            tmpstring = tmpstring.Replace("</strong>", ":")
            tmpstring = tmpstring.Replace("&deg;", "°")
            rm.description = Trim(tmpstring)
            mr.re.recipemethodlist.Add(rm)
            tmpptr = html.IndexOf("<li><span>", htmlptr)
        Loop

        Return True
    End Function

    ''' <summary>
    ''' Removes the first "(...)" group, and every identical copy of it, from tmpstring; "butter
    ''' (softened), chopped" becomes "butter , chopped". Only the first "(" and the first ")" are
    ''' used.
    ''' </summary>
    Private Sub StripBrackets()
        Dim brack As String
        Dim endbrack As Integer
        Dim startbrack As Integer

        ' remove any bracketed sections as are usually not of interest
        startbrack = tmpstring.IndexOf("(", 0)
        If startbrack = -1 Then Exit Sub
        endbrack = tmpstring.IndexOf(")", 0)
        ' The group runs from the first "(" through the first ")", brackets included.
        brack = tmpstring.Substring(startbrack, endbrack + 1 - startbrack)
        tmpstring = tmpstring.Replace(brack, "")

    End Sub

    ''' <summary>
    ''' Same sequence as BOBuildRecord, using the WW parsers: clear, parse header, ingredients and
    ''' methods in order, then bind mw's views and close; any parser returning False leaves the
    ''' window open.
    ''' </summary>
    Function WWBuildRecord() As Boolean
        mr.InitRecipeFields()
        SetRecipeExpanders()
        WWBuildRecord = False

        mr.re.recipeheader = New Recipes.RecipeHead

        If WWBuildHeader() = False Then Exit Function
        If WWBuildIngredients() = False Then Exit Function
        If WWBuildMethods() = False Then Exit Function

        mw.methods.ItemsSource = Nothing
        mw.methods.ItemsSource = mr.re.recipemethodlist
        mw.ingrgrid.itemssource = Nothing
        mw.ingrgrid.itemssource = mr.re.recipeingredientlist
        mw.maintrecipe.datacontext = Nothing
        mw.maintrecipe.datacontext = mr.re.recipeheader
        MarkErrorRed()
        datahaschanged = True
        Me.Close()

        Return True


    End Function

    ''' <summary>
    ''' Takes the recipe name from the title div, then the serving size and a cooking-time label,
    ''' moving htmlptr forward as it goes.
    ''' </summary>
    Private Function WWBuildHeader() As Boolean

        WWBuildHeader = False
        ' get the recipe name
        tmpptr = html.IndexOf("<div id=""title""><h1>", htmlptr)
        If tmpptr = -1 Then
            rmessages.Text = "No Recipe name found"
            Return False
        End If

        htmlptr = html.IndexOf("</h1></div>", tmpptr)
        ' 20 is the length of `<div id="title"><h1>`; names are cut to 50 characters below.
        mr.re.recipeheader.recipename = Trim(html.Substring(tmpptr + 20, htmlptr - tmpptr - 20))
        mr.re.recipeheader.recipename = mr.re.recipeheader.recipename.Substring(0, Math.Min(mr.re.recipeheader.recipename.Length, 50))

        ' 27 is the length of this label. Examples: "Serves 4-6<br>" gives "4" through the dash,
        ' "Serves 4 people<br>" gives "4" through the space found from one character after the
        ' label, and "Serves 4<br>" reads up to <br>.
        tmpptr = html.IndexOf("<b>Serving size:</b> Serves", tmpptr)
        If Not tmpptr = -1 Then
            htmlptr = html.IndexOf("<br>", tmpptr)
            tmpptr2 = html.IndexOf("-", tmpptr)
            If tmpptr2 < htmlptr Then
                tmpstring = Trim(html.Substring(tmpptr + 27, tmpptr2 - tmpptr - 27))
            Else
                tmpptr2 = html.IndexOf(" ", tmpptr + 28)
                If tmpptr2 < htmlptr Then
                    tmpstring = Trim(html.Substring(tmpptr + 27, tmpptr2 - tmpptr - 27))
                Else
                    tmpstring = Trim(html.Substring(tmpptr + 27, htmlptr - tmpptr - 27))
                End If
            End If
            If IsNumeric(tmpstring) Then mr.re.recipeheader.numberofpeople = CInt(tmpstring)
        End If

        tmpptr = html.IndexOf("<b>Cooking time:</b>", htmlptr)
        If Not tmpptr = -1 Then
            htmlptr = html.IndexOf("<br>", tmpptr)
            tmpstring = Trim(html.Substring(tmpptr + 20, htmlptr - tmpptr - 20))
            ' Each label maps to a fixed number of minutes; any other text leaves cookingtime
            ' unset.
            Select Case tmpstring
                Case "Less than 15 minutes"
                    mr.re.recipeheader.cookingtime = 15
                Case "Less than 30 minutes"
                    mr.re.recipeheader.cookingtime = 30
                Case "Less than 60 minutes"
                    mr.re.recipeheader.cookingtime = 60
                Case "More than 1 hour"
                    mr.re.recipeheader.cookingtime = 90
                Case "More than 2 hours"
                    mr.re.recipeheader.cookingtime = 150
            End Select
        End If


        Return True

    End Function

    ''' <summary>
    ''' Same name and preparation reading as BRBuildIngr, except that bracketed text is removed from
    ''' the line first.
    ''' </summary>
    Private Sub WWBuildIngr(ri As Recipes.RecipeIngredient)
        Dim td As New DbCommon.returndata

        If ri.quantity = "" And ri.measurementunitname = "" Then
            tmpptr = 0
        End If
        Me.StripBrackets()
        ' get the ingredient
        tmpptr2 = tmpstring.IndexOf(",", tmpptr)

        If tmpptr2 = -1 Then
            td.searchstring = Trim(tmpstring.Substring(tmpptr))
        Else
            td.searchstring = Trim(tmpstring.Substring(tmpptr, tmpptr2 - tmpptr))
            ri.preparation = Trim(tmpstring.Substring(tmpptr2 + 1))
        End If

        ingredientrec.IsIngredientInList(td)
        If td.index <> -1 Then
            ri.ingredientid = Ingredient.ingredientlist.Item(td.index).ingredientid
            ri.pluralind = td.plural
            ri.ingredientname = td.searchstring
        Else
            If Not Me.CheckTranslate(td.searchstring, ri.ingredientid,
              ri.ingredientname, ri.pluralind, "Ingredient") Then
                ri.ingredientname = "Error - " & td.searchstring
            End If
        End If


    End Sub

    ''' <summary>
    ''' Reads the lines separated by &lt;br/&gt; from after the INGREDIENTS heading up to the next
    ''' "/div"; the text after the last &lt;br/&gt; is handled after the loop. Lines whose name
    ''' contains &lt;i&gt; are headings and are dropped.
    ''' </summary>
    Private Function WWBuildIngredients() As Boolean
        Dim ri As Recipes.RecipeIngredient
        Dim stoppoint As Integer

        WWBuildIngredients = False
        tmpptr = html.IndexOf("<div id=""article_subheading"">INGREDIENTS", htmlptr)
        tmpptr = tmpptr + 70
        ' The ingredient block ends at the first "/div" after its start.
        stoppoint = html.IndexOf("/div", tmpptr)

        mr.re.recipeingredientlist = New ObservableCollection(Of Recipes.RecipeIngredient)
        ' while <br is found and not at ending div
        Do While tmpptr > -1 And htmlptr < stoppoint
            htmlptr = html.IndexOf("<br/>", tmpptr)
            If htmlptr < stoppoint Then
                ri = New Recipes.RecipeIngredient
                tmpstring = html.Substring(tmpptr, htmlptr - tmpptr)
                tmpstring = Trim(tmpstring)
                If Not tmpstring = "" And htmlptr < stoppoint Then
                    WWIngredientSplit(ri)
                    ' don't add recipe headings to ingredient list
                    If ri.ingredientname.IndexOf("<i>", 0) = -1 Then
                        mr.re.recipeingredientlist.Add(ri)
                    End If
                End If
                ' htmlptr sits on this <br/>, so the search finds it again and +5 steps past its
                ' five characters to the next line.
                tmpptr = html.IndexOf("<br/>", htmlptr) + 5
            End If
        Loop

        ' check for last ingredient
        htmlptr = html.IndexOf("</div>", tmpptr)
        ' The text after the last <br/> up to </div> is the final ingredient; an empty remainder
        ' adds nothing.
        tmpstring = html.Substring(tmpptr, htmlptr - tmpptr)
        tmpstring = Trim(tmpstring)
        If Not tmpstring = "" Then
            ri = New Recipes.RecipeIngredient
            WWIngredientSplit(ri)
            mr.re.recipeingredientlist.Add(ri)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Uses the tmpptr and tmpptr2 that WWBuildQty left. For "2 cups sugar" both are 1, so the unit
    ''' runs from 2 to the next space, giving "cups". For "250g butter" tmpptr2 is 3 and tmpptr is
    ''' 4, so they become 4 and 2 and the unit is the single character at 3, "g". A match moves
    ''' tmpptr to the space, where WWBuildIngr starts.
    ''' </summary>
    Private Sub WWBuildMU(ri As Recipes.RecipeIngredient)
        Dim td As DbCommon.returndata

        ' Equal values mean the quantity ended at the first space.
        If tmpptr2 = tmpptr Then
            tmpptr2 = tmpstring.IndexOf(" ", tmpptr + 1)
        Else
            ' Otherwise the unit is attached to the number, and it is read from the end of the
            ' digits up to the first space.
            Dim t As Integer
            t = tmpptr2
            tmpptr2 = tmpptr
            tmpptr = t - 1
        End If
        If tmpptr2 <> -1 Then
            td = New DbCommon.returndata
            td.searchstring = Trim(tmpstring.Substring(tmpptr + 1, tmpptr2 - tmpptr - 1))
            MeasurementUnit.IsMeasurementUnitInList(td)
            ' get the measurement
            If td.index = -1 Then
                If Me.CheckTranslate(td.searchstring, ri.MeasurementUnitId,
                  ri.MeasurementUnitName, ri.MeasurementPlural, "Measurement Unit") Then
                    tmpptr = tmpptr2
                End If
            ElseIf Not td.index = -1 Then
                ri.MeasurementUnitId =
                MeasurementUnit.measurementunitlist.Item(td.index).MeasurementUnitId
                ri.MeasurementUnitName = td.searchstring
                ri.MeasurementPlural = td.plural
                tmpptr = tmpptr2
            End If

        End If

    End Sub

    ''' <summary>
    ''' Converts "1/2" style text to single characters first, then takes the leading digits and an
    ''' optional fraction character that follows them. It leaves tmpptr at the first space and
    ''' tmpptr2 just past the quantity; "250g butter" gives "250" with tmpptr 4 and tmpptr2 3.
    ''' </summary>
    Private Function WWBuildQty() As String

        Dim q As String = ""
        ' This local flag hides the class field, so the lookup does not disturb the flag used by
        ' the Add methods.
        Dim found As Boolean
        Me.ConvertFractions(tmpstring)
        tmpptr = tmpstring.IndexOf(" ", 0)
        Dim i As Integer = 0
        Do While i < tmpptr And IsNumeric(tmpstring.Substring(i, 1))
            q &= tmpstring.Substring(i, 1)
            i = i + 1
        Loop

        If i < tmpptr Then
            found = False
            Dim j As Integer
            For j = 1 To DbCommon.fractiontable.GetUpperBound(0)
                If DbCommon.fractiontable(j, 1).Length = 1 Then
                    If tmpstring.Substring(i, 1) = DbCommon.fractiontable(j, 1) Then
                        q &= " " & tmpstring.Substring(i, 1)
                        found = True
                        Exit For
                    End If
                End If
            Next
        End If

        ' A matched fraction character is one more character of quantity.
        If found Then
            tmpptr2 = i + 1
        Else
            tmpptr2 = i
        End If
        Return q

    End Function

    ''' <summary>
    ''' Quantity, unit and name must run in this order, since each reads the cursors the one before
    ''' it left.
    ''' </summary>
    Private Sub WWIngredientSplit(ri As Recipes.RecipeIngredient)

        ri.Quantity = WWBuildQty()
        WWBuildMU(ri)
        WWBuildIngr(ri)


    End Sub

    ''' <summary>
    ''' Reads the &lt;br/&gt;-separated lines of the method block up to the next &lt;/div&gt; as
    ''' steps, handling the text after the last &lt;br/&gt; after the loop. &lt;i&gt; is dropped,
    ''' its closing tag becomes a colon, and &amp;deg; becomes a degree sign.
    ''' </summary>
    Private Function WWBuildMethods() As Boolean

        Dim rm As Recipes.RecipeMethod
        Dim stoppoint As Integer

        WWBuildMethods = False
        tmpptr = html.IndexOf("METHOD</div><br/><div id=""body"">", htmlptr)
        ' Skips the 32 characters of the marker, so the first line starts right after it.
        tmpptr = tmpptr + 32
        stoppoint = html.IndexOf("</div>", tmpptr)

        mr.re.recipemethodlist = New ObservableCollection(Of Recipes.RecipeMethod)
        Do While tmpptr > -1 And Not htmlptr = -1 And htmlptr < stoppoint

            htmlptr = html.IndexOf("<br/>", tmpptr)

            If htmlptr < stoppoint And htmlptr > -1 Then
                tmpstring = html.Substring(tmpptr, htmlptr - tmpptr)
                tmpstring = Trim(tmpstring)
                tmpstring = tmpstring.Replace("<i>", "")
                ' An italic lead-in therefore reads as "Label: text".
                tmpstring = tmpstring.Replace("</i>", ":")
                tmpstring = tmpstring.Replace("&deg;", "°")
                If Not tmpstring = "" Then
                    rm = New Recipes.RecipeMethod
                    rm.description = Trim(tmpstring)
                    mr.re.recipemethodlist.Add(rm)
                End If
                ' htmlptr sits on this <br/>, so +5 steps past it to the next line.
                tmpptr = html.IndexOf("<br/>", htmlptr) + 5
            End If
        Loop

        ' check for last method
        htmlptr = html.IndexOf("</div>", tmpptr)
        ' The text after the last <br/> up to </div> is the final step.
        tmpstring = html.Substring(tmpptr, htmlptr - tmpptr)
        tmpstring = Trim(tmpstring)
        tmpstring = tmpstring.Replace("<i>", "")
        tmpstring = tmpstring.Replace("</i>", ":")
        tmpstring = tmpstring.Replace("&deg;", "°")
        If Not tmpstring = "" Then
            rm = New Recipes.RecipeMethod
            rm.description = tmpstring
            mr.re.recipemethodlist.Add(rm)
        End If
        Return True

    End Function

    ''' <summary>
    ''' Looks up search, ignoring case, in the translation table loaded for the chosen website,
    ''' among the rows whose mwfield equals tpe. retid, retname and retplural (the stored plural
    ''' flag) are written only on a match, and False leaves them unchanged.
    ''' </summary>
    Private Function CheckTranslate(search As String, ByRef retid As Integer,
      ByRef retname As String, ByRef retplural As Integer, tpe As String) As Boolean

        ' The first matching row wins; falling through the loop returns the False set here.
        CheckTranslate = False
        For Each i In it.translatelist
            If i.mwfield = tpe Then
                If search.ToLower = i.importname.ToLower Then
                    If tpe = "Ingredient" Then
                        retid = i.ingredientid
                        retname = i.ingredientname
                        retplural = i.ingredientpluralind
                    Else
                        retid = i.measurementunitid
                        retname = i.measurementunitname
                        retplural = i.measurementunitpluralind
                    End If
                    Return True
                End If
            End If
        Next

    End Function

    ''' <summary>
    ''' Takes the first slash together with one character on each side, so "1 1/2" gives "1/2", and
    ''' looks that text up in column 0 of fractiontable among rows whose column 1 is a single
    ''' character. On a match every occurrence of the three characters is replaced with column 1;
    ''' otherwise tstr is left as it was.
    ''' </summary>
    Private Sub ConvertFractions(ByRef tstr As String)
        Dim tmpf As String
        Dim rplc As String
        Dim found As Boolean
        Dim slashpos As Integer
        rplc = ""
        slashpos = tstr.IndexOf("/", 0)
        If slashpos = -1 Then Exit Sub
        ' Only one digit on each side of the slash is read.
        tmpf = tstr.Substring(slashpos - 1, 3)
        For z = 1 To fractiontable.GetUpperBound(0)
            If fractiontable(z, 1).Length = 1 Then
                If tmpf = fractiontable(z, 0) Then
                    rplc = fractiontable(z, 1)
                    found = True
                    Exit For
                End If
            End If
        Next

        ' Replace acts on every occurrence in tstr, not only the first one.
        If found Then tstr = tstr.Replace(tmpf, rplc)

    End Sub

    Public Function GetEmptyWebProxy() As IWebProxy

        ' to stop it looking for a proxy and slowing everything up
        Return Nothing

    End Function


    ''' <summary>
    ''' Lets the user pick the archive file; the chosen path goes into fname, which ImportRecipe and
    ''' AddRecipeImage read.
    ''' </summary>
    Public Function GetInputFilename() As Boolean
        GetInputFilename = False

        rmessages.Text = ""

        ' use dialog to get file name
        Dim oFD As New System.Windows.Forms.OpenFileDialog()

        oFD.InitialDirectory = workdirectory & "\"
        oFD.Filter = "All Files |*.*"
        ' The dialog's result is not checked, so fname takes whatever FileName holds once the
        ' dialog closes.
        oFD.ShowDialog()
        fname.Text = oFD.FileName

        Return True

    End Function

    ''' <summary>
    ''' Downloads the page named in fname into html and normalises it for the parsers; any failure
    ''' is shown in rmessages and returns False.
    ''' </summary>
    Public Function GetResults() As Boolean

        Dim client As WebClient
        Try
            client = New WebClient()
            client.Proxy = GetEmptyWebProxy()
            ' An empty address is rejected before any download.
            If (fname.Text Is Nothing) Or (fname.Text = "") Then
                rmessages.Text = "No URL specified for recipe"
                Return False
            End If
            If mwimportlabel.Content = "Big Oven URL" Then
                ' A browser-style User-Agent header is sent only for the BO label.
                client.Headers.Add("User-Agent", "Mozilla/5.0 (compatible; MSIE 9.0; Windows NT 6.1; Trident/5.0)")
            End If
            html = client.DownloadString(fname.Text)
            ' Removing CR, LF and tab lets the parsers match tags that the page split across lines
            ' or indented.
            html = html.Replace(Chr(13), "")
            html = html.Replace(Chr(10), "")
            html = html.Replace(Chr(9), "")
            html = html.Replace("Â", "")
            ' Fraction entities become single characters, so quantity parsing can compare them one
            ' character at a time.
            html = html.Replace("&frac14;", "¼")
            html = html.Replace("&frac13;", "⅓")
            html = html.Replace("&frac12;", "½")
            html = html.Replace("&frac23;", "⅔")
            html = html.Replace("&frac34;", "¾")


        Catch ex As System.Exception
            rmessages.Text = ex.Message
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Outlines grid cells in red: the ingredient cell (column 2) when the name starts with
    ''' "Error", and the unit cell (column 1) when the unit name starts with "E ". Those prefixes
    ''' come from the BuildIngr and BOBuildMU methods, and row j of the grid is item j of
    ''' recipeingredientlist.
    ''' </summary>
    Private Sub MarkErrorRed()

        Dim cell As DataGridCell
        Dim j As Integer
        Dim mu As String
        For j = 0 To mr.re.recipeingredientlist.Count - 1
            Dim ing As String = mr.re.recipeingredientlist.Item(j).ingredientname
            ' Math.Min keeps Substring inside names shorter than five characters.
            If ing.Substring(0, Math.Min(ing.Length, 5)) = "Error" Then
                cell = GlobalCode.GetCell(mw.ingrgrid, j, 2)
                cell.BorderBrush = Brushes.Red
                cell.BorderThickness = New Thickness(2)
            End If
            If Not mr.re.recipeingredientlist.Item(j).measurementunitname Is Nothing Then

                mu = mr.re.recipeingredientlist.Item(j).measurementunitname
                ' Units with no name are skipped by the Nothing check above.
                If mu.Substring(0, Math.Min(mu.Length, 2)) = "E " Then
                    cell = GlobalCode.GetCell(mw.ingrgrid, j, 1)
                    cell.BorderBrush = Brushes.Red
                    cell.BorderThickness = New Thickness(2)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Loads the translation table when a website source is set, then runs the import chosen by
    ''' mwimportlabel's text. An unexpected exception is shown on mw.messages and closes this
    ''' window.
    ''' </summary>
    Private Function ProccessImports() As Boolean

        ProccessImports = False
        Try

            ' The archive import does not use the translation table, and importsource is still
            ' Nothing until a website button is first chosen.
            If Not importsource = Nothing Then
                If Not it.GetImportTranslations(importsource, it.translatelist) Then
                    rmessages.Text = "Cannot read translation table"
                    Beep()
                    Exit Function
                End If
            End If
            ' These strings must match the label texts that selectbuttons_Checked sets, character
            ' for character; any other label does nothing.
            Select Case mwimportlabel.Content
                Case "Input File:"
                    ImportRecipe()
                    ' The report is copied only after the archive import has finished or stopped.
                    For Each rep In importreport
                        updatelist.Items.Add(rep)
                    Next
                Case "Big Oven URL"
                    If GetResults() = False Then
                        Beep()
                        Exit Function
                    Else
                        If BOBuildRecord() = False Then
                            Beep()
                            Exit Function
                        End If
                    End If
                Case "Best Recipes URL:"
                    If GetResults() = False Then
                        Beep()
                        Exit Function
                    Else
                        If BRBuildRecord() = False Then
                            Beep()
                            Exit Function
                        End If
                    End If
                Case "Australian Woman's Weekly URL:"
                    If GetResults() = False Then
                        Beep()
                        Exit Function
                    Else
                        If WWBuildRecord() = False Then
                            Beep()
                            Exit Function
                        End If
                    End If

                Case Else
                    Exit Function
            End Select

        Catch ex As Exception
            Beep()
            mw.messages.Text = "Unexpected error while importing - " & ex.Message
            Me.Close()
        End Try

    End Function

    Private Sub SetRecipeExpanders()

        mw.exgeneral.isexpanded = True
        mw.excategories.isexpanded = True
        mw.exingredients.isexpanded = True
        mw.exmethods.isexpanded = True

    End Sub

    ''' <summary>
    ''' Dispatches on the button's Name, so the cases must match the names of the three handled
    ''' buttons.
    ''' </summary>
    Private Sub Buttons_Click(sender As Object, e As RoutedEventArgs) Handles rcancel.Click, browse.Click,
                     rimport.Click
        Dim btnname As String = CType(sender, Controls.Button).Name

        Select Case btnname
            Case "rcancel"
                Me.Close()
            Case "rimport"
                ' The import writes into mr.re, so an open item is closed first.
                If appbodyopen AndAlso Not OpenMWObject(functiontype.fclose) Then Exit Sub
                ' Importing starts only after any open item in the main window has closed.
                If ProccessImports() = False Then Exit Sub
            Case "browse"
                GetInputFilename()
        End Select

    End Sub

    ''' <summary>
    ''' Sets the label text that ProccessImports switches on, the default contents of fname, the
    ''' help text and the source code for the translation table. The browse button and the report
    ''' list are shown only for the archive source.
    ''' </summary>
    Private Sub selectbuttons_Checked(sender As Object, e As RoutedEventArgs) Handles menuwizsource.Checked,
    bigovensource.Checked, bestrecipesource.Checked,
        womansweeklysource.Checked
        Dim rbname As String = CType(sender, RadioButton).Name

        Select Case rbname
            Case "menuwizsource"
                ' This text is the key ProccessImports matches for the archive import.
                mwimportlabel.Content = "Input File:"
                fname.Text = DbCommon.workdirectory & "\recipes.xml"
                fhelp.Text = ""
                Me.browse.visibility = Visibility.Visible
                Me.updatelist.visibility = Visibility.Visible
                Me.resultlabel.visibility = Visibility.Visible
            Case "bigovensource"
                mwimportlabel.Content = "Big Oven URL"
                fname.Text = ""
                fhelp.Text = "Display the required Big Oven Recipe in your Browser." & Chr(10) _
                             & "Copy the address (URL) of the Web page and paste it in the field above.  " & Chr(10) _
                             & "Then click on Import." & Chr(10) _
                             & "Example of a URL: " & Chr(10) _
                             & "http://www.bigoven.com/recipe/158214/parmesan-crusted-chicken"
                Me.browse.visibility = Visibility.Collapsed
                Me.updatelist.visibility = Visibility.Collapsed
                Me.resultlabel.visibility = Visibility.Collapsed
                ' "BO" selects which translation rows GetImportTranslations loads.
                importsource = "BO"
            Case "bestrecipesource"
                mwimportlabel.Content = "Best Recipes URL:"
                mwimportlabel.Visibility = Visibility.Visible
                fname.Text = ""
                fhelp.Text = "Display the required Best Recipe in your Browser." & Chr(10) _
                            & "Copy the address (URL) of the Web page and paste it in the field above.  " &
                            Chr(10) _
                            & "Then click on Import." & Chr(10) _
                            & "Example of a URL: " & Chr(10) _
                            & "http://www.bestrecipes.com.au/recipe/Sugared-Peanut-Butter-Biscuits-L12609.html"
                Me.browse.visibility = Visibility.Collapsed
                Me.updatelist.visibility = Visibility.Collapsed
                Me.resultlabel.visibility = Visibility.Collapsed
                importsource = "BR"
            Case "womansweeklysource"
                mwimportlabel.Content = "Australian Woman's Weekly URL:"
                mwimportlabel.Visibility = Visibility.Visible
                fname.Text = ""
                fhelp.Text = "Display the required Woman's Weekly recipe in your Browser." & Chr(10) _
                             & "Copy the address (URL) of the Web page and paste it in the field above.  " & Chr(10) _
                             & "Then click on Import." & Chr(10) _
                             & "Example of a URL: " & Chr(10) _
                             & "http://aww.ninemsn.com.au/food/freshtv/791720/chicken-mappas"
                Me.browse.visibility = Visibility.Collapsed
                Me.updatelist.visibility = Visibility.Collapsed
                Me.resultlabel.visibility = Visibility.Collapsed
                importsource = "WW"
        End Select
        ' Focus returns to fname, ready for a path or an address.
        fname.Focus()

    End Sub

    Private Sub help_Click(sender As Object, e As RoutedEventArgs) Handles help.Click
        ShowHelp("importrecipe")
    End Sub
End Class
