Imports System.Data.OleDb
Imports System.Windows.Forms.Control
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Documents
Imports System.Windows.Controls
Imports System.IO
''' <summary>
''' Shared state and helpers used across the program: folder paths, one OleDb connection and reader
''' that the data classes reuse, the last database error text, fraction conversion for quantities,
''' help lookup and recipe layout into a FlowDocument.
''' </summary>
Public Class DbCommon
    Public Shared workdirectory As String
    Public Shared exedirectory As String
    Public Shared imagedirectory As String
    Public Shared soundsdirectory As String
    Public Shared currentcidate As Date
    Public Shared versioninfo As Version
    ''' <summary>
    ''' The database file path is appended to this prefix to form the full connection string for the
    ''' ACE OLE DB provider.
    ''' </summary>
    Public Shared initconnectionstring = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source="
    Public Shared focusdlg As String
    Public Shared dbfullpath
    ''' <summary>
    ''' One reader shared by the data classes; each query that calls ExecuteReader replaces it.
    ''' </summary>
    Public Shared rdr As OleDbDataReader
    ''' <summary>
    ''' Every OleDbCommand in the data classes runs on this single connection, so it must be open
    ''' before any of them is called.
    ''' </summary>
    Public Shared conn As New OleDbConnection
    Public Enum migraterc
        noupdateneeded
        updateneeded
        dberror
        oldprogram
    End Enum
    Public Enum storerectype
        isle
        section
    End Enum
    Public Enum initrc
        migratecancelled
        migratefailed
        dberror
        ok
    End Enum
    Public Enum selectplurals
        no
        yes
    End Enum
    Public Enum newitemenum
        newitem
        olditem
    End Enum
    Public Enum printenum
        menu
        disprecipe
        recipe
        shoppinglist
        store
        cookinginstructions
    End Enum
    Public Enum ingredientcategory
        menuselected
        regular
        regularticked
        manual
        all
    End Enum
    Public Enum mealdishtype
        category
        recipe
    End Enum
    Public Enum originenum
        manual
        menu
        regular
    End Enum
    Public Shared msg As String
    Public Shared importing As Boolean = False
    ''' <summary>
    ''' Each data method clears this at its start and fills it when a database call fails, so it
    ''' only describes the most recent call.
    ''' </summary>
    Public Shared dberrormsg As String = ""
    Public Shared ingdialogclosing As Boolean = False
    Structure returndata
        Dim searchstring As String
        Dim currentid As Integer
        Dim index As Integer
        Dim plural As Integer
    End Structure
    ''' <summary>
    ''' Columns are the typed form, the display form (a single fraction character where one exists)
    ''' and the value as three-place decimal text. Rows rise from zero to one whole, and
    ''' DecimalToFraction depends on that order.
    ''' </summary>
    Public Shared fractiontable(,) As String = {{"  ", "  ", ".000"}, {"1/12", "1/12", ".083"}, {"1/10", "1/10", ".100"}, _
    {"1/8", "⅛", ".125"}, {"1/6", "⅙", ".167"}, {"1/5", "⅕", ".200"}, {"1/4", "¼", ".250"}, {"3/10", "3/10", ".300"}, _
    {"1/3", "⅓", ".333"}, {"3/8", "⅜", ".375"}, {"2/5", "⅖", ".400"}, {"5/12", "5/12", ".417"}, {"1/2", "½", ".500"}, {"7/12", "7/12", ".583"}, _
    {"3/5", "⅗", ".600"}, {"5/8", "⅝", ".625"}, {"2/3", "⅔", ".667"}, {"7/10", "7/10", ".700"}, {"3/4", "¾", ".750"}, {"4/5", "⅘", ".800"}, _
    {"5/6", "⅚", ".833"}, {"7/8", "⅞", ".875"}, {"11/12", "11/12", ".917"}, {"1", "1", 1}}
    ''' <summary>
    ''' Maps a screen key to a topic page inside MenuWiz.chm, and is searched by ShowHelp.
    ''' </summary>
    Public Shared helptable(,) As String = {{"recipe", "Recipes.htm"}, {"menu", "Menus.htm"}, {"template", "Menu Templates.htm"}, _
    {"shoppinglist", "Shopping Lists.htm"}, {"meal", "Meal Templates.htm"}, {"ingredients", "Ingredients.htm"}, _
    {"cookinginstructions", "Cooking Instructions.htm"}, {"categories", "Categories.htm"}, {"recipelist", "Recipe List.htm"}, _
    {"dispmeal", "Cooking Instructions.htm"}, {"disprecipe", "Display Recipe.htm"}, {"exportrecipe", "Export.htm#export"}, _
    {"findrecipe", "Find Recipe.htm"}, {"recipeimage", "Recipes.htm#images"}, {"importrecipe", "Export.htm#import"}, _
    {"bulkingredient", "Bulk Ingredient Change.htm"}, {"translate", "Translate.htm"}, {"movelocs", "Move Ingredient Locations.htm"}, _
    {"print", "Print.htm"}, {"replaceingredient", "Replace Ingredient.htm"}, {"settings", "Settings.htm"}, _
    {"munits", "Measurement Units.htm"}, {"shops", "Stores.htm"}}
    Structure IngredientRD
        Dim plural As Integer
        Dim ingr As Ingredient
        Dim calledfromrecipes As Boolean
        Dim ingredientname As String
        Dim showdialog As Boolean
    End Structure
    Structure MuRD
        Dim plural As Integer
        Dim mur As MeasurementUnit
        Dim calledfromrecipes As Boolean
        Dim measurementunitname As String
        Dim showdialog As Boolean
    End Structure
    ''' <summary>
    ''' Fills a new, empty database on the open conn from MenuWiz.sql, which lies beside this
    ''' program. Statements end with ; and lines starting with -- are skipped. Returns False at the
    ''' first failing statement, with the error and the statement in dberrormsg.
    ''' </summary>
    Shared Function CreateDatabase() As Boolean
        Dim script As String = ""
        dberrormsg = ""
        For Each line As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "MenuWiz.sql"))
            ' Only whole lines that begin with -- are dropped. A -- written after code on the same
            ' line stays in the script.
            If Not line.TrimStart.StartsWith("--") Then script &= line & vbCrLf
        Next
        ' Splitting on every semicolon means a ; anywhere in the script, even inside quoted text,
        ' ends a statement.
        For Each stmt As String In script.Split(";"c)
            If stmt.Trim = "" Then Continue For
            Try
                Dim cm As New OleDbCommand(stmt.Trim, conn)
                cm.ExecuteNonQuery()
            Catch ex As Exception
                dberrormsg = ex.Message & " " & stmt.Trim
                Return False
            End Try
        Next
        Return True
    End Function
    ''' <summary>
    ''' Turns decimal text into a whole number plus the nearest table fraction. For example "1.5"
    ''' gives "1 ½", because .500 equals the ½ row and is not nearer the row below. Text without a
    ''' decimal point comes back unchanged, and a zero value gives "".
    ''' </summary>
    Shared Function DecimalToFraction(qty As String) As String
        Dim fraction As String = ""
        Dim frc As String
        Dim intqty As Integer
        Dim whole As String = ""
        If qty = 0 Then
            Return fraction
        End If
        intqty = qty.IndexOf(".")
        If intqty = -1 Then Return qty
        ' A leading "0" is dropped, so "0.25" yields just "¼".
        If intqty > 0 And qty.Substring(0, intqty) <> "0" Then whole = qty.Substring(0, intqty) & " "
        frc = qty.Substring(intqty)
        For i = 1 To fractiontable.GetUpperBound(0)
            ' Padding to four characters lets ".5" compare as ".500" against the three-place table
            ' text.
            frc = frc.PadRight(4, "0")
            ' Rows are compared as text. The first row that is not below the decimal part is
            ' chosen, and then whichever of that row and the one before is nearer wins.
            If frc <= fractiontable(i, 2) Then
                ' With ".950", the ".917" row is passed and the last row "1" is reached. Since
                ' .950 - .917 = .033 is less than 1 - .950 = .050, the result is "11/12".
                If CDbl(frc) - CDbl(fractiontable(i - 1, 2)) < CDbl(fractiontable(i, 2)) - CDbl(frc) Then
                    whole += fractiontable(i - 1, 1)
                ElseIf i = fractiontable.GetUpperBound(0) Then
                    ' Nearer to the next whole number than to 11/12.
                    Exit For
                Else
                    whole += fractiontable(i, 1)
                End If
                Return whole
            End If
        Next

        'If we get here then we will have to round up
        intqty = Val(whole) + 1
        whole = intqty.ToString
        Return whole

    End Function
    ''' <summary>
    ''' Reverses DecimalToFraction. Plain numbers convert directly, and "1 ½" becomes 1 + .500 =
    ''' 1.5. The fraction must match the table's display column exactly, so "1/2" is not found,
    ''' while forms with no special character such as "1/12" are found. An unknown fraction returns
    ''' -1, and Nothing or blank returns 0.
    ''' </summary>
    Shared Function QtyToDecimal(qty As String) As Single
        Dim decimalqty As Single = -1
        If qty Is Nothing Then Return 0
        Dim frcpart As String
        Dim fndfrc As Boolean
        Dim iloc As Integer
        Dim frcindex As Integer

        qty = qty.Trim
        If qty = "" Then Return 0

        'First check if the entire quantity is numeric
        If IsNumeric(qty) Then
            decimalqty = qty
        Else
            'Ok mustbe a whole number with a fraction or just a fraction
            iloc = qty.IndexOf(" ")
            If iloc > -1 Then
                ' The text before the first space must convert to a number, or CSng raises an
                ' exception.
                decimalqty = CSng(qty.Substring(0, iloc))
                iloc += 1
            Else
                decimalqty = 0
                iloc = 0
            End If
            frcpart = qty.Substring(iloc, qty.Length - iloc)
            fndfrc = False
            For frcindex = 0 To fractiontable.GetUpperBound(0)
                If fractiontable(frcindex, 1) = frcpart Then
                    decimalqty += fractiontable(frcindex, 2)
                    fndfrc = True
                    Exit For
                End If
            Next

            If fndfrc = False Then Return -1
        End If

        Return decimalqty
    End Function
    ''' <summary>
    ''' Opens MenuWiz.chm from exedirectory at the page mapped to curfunc. Keys not in helptable
    ''' open Overview.htm.
    ''' </summary>
    Shared Sub ShowHelp(curfunc As String)
        Dim helpfile As String = "Overview.htm"
        For hloop = 0 To helptable.GetUpperBound(0)
            If curfunc = helptable(hloop, 0) Then
                helpfile = helptable(hloop, 1)
                Exit For
            End If
        Next
        System.Windows.Forms.Help.ShowHelp(Nothing, "file://" & exedirectory & "\MenuWiz.chm", System.Windows.Forms.HelpNavigator.Topic, helpfile)
    End Sub
    ''' <summary>
    ''' Appends the recipe to flowdoc in order: title, an optional right-floated image, the
    ''' ingredients, the method steps, the number served and an optional hard-copy location.
    ''' Quantities are scaled to noserved. It always returns True, and an image load error is left
    ''' in msg.
    ''' </summary>
    Shared Function FormatRecipe(ByRef flowdoc As System.Windows.Documents.FlowDocument, ByRef re As Recipes, imgwidth As Double, noserved As Integer) As Boolean
        Dim f As Floater
        Dim p As Paragraph
        Dim i As Integer
        Dim b As BlockUIContainer
        Dim img As Image
        Dim l As List
        Dim li As ListItem

        Dim bi As Bold
        img = New System.Windows.Controls.Image
        msg = ""
        Dim pm As Paragraph
        Dim newqty As Single
        ' The scale factor is noserved over the recipe's own count. For example, 6 served from a
        ' recipe for 4 gives 1.5. A zero on either side keeps factor 1, which avoids dividing by
        ' zero.
        If noserved = 0 Or re.recipeheader.numberofpeople = 0 Then
            newqty = 1
        Else
            newqty = noserved / re.recipeheader.numberofpeople
            ' The header on re is changed here, so the caller's recipe now shows the new count.
            re.recipeheader.numberofpeople = noserved
        End If
        pm = New Paragraph
        With pm
            .Margin = New Thickness(25, 2, 0, 0)
            .FontWeight = FontWeights.Bold
            .FontSize = 22
            .Inlines.Add(re.recipeheader.recipename)
            .TextAlignment = TextAlignment.Center
        End With
        flowdoc.Blocks.Add(pm)
        ' A width of 0 or less leaves out the image block entirely. When the file fails to load,
        ' an empty image is still placed.
        If imgwidth > 0 Then
            If re.recipeheader.imagesource <> "" Then
                Try
                    img.Source = New System.Windows.Media.Imaging.BitmapImage(New System.Uri(imagedirectory & re.recipeheader.imagesource))
                Catch ex As Exception
                    msg = ex.Message
                End Try
            End If
            p = New Paragraph
            f = New Floater
            With f
                .Margin = New Thickness(20)
                .Width = imgwidth
                .HorizontalAlignment = HorizontalAlignment.Right
                b = New BlockUIContainer(img)
                .Blocks.Add(b)
            End With
            p.Inlines.Add(f)
            flowdoc.Blocks.Add(p)
        End If
        pm = New Paragraph
        With pm
            .Margin = New Thickness(25, 0, 10, 0)
            .FontWeight = FontWeights.Bold
            .FontSize = 16
            .Inlines.Add("Ingredients")
        End With
        flowdoc.Blocks.Add(pm)
        l = New List
        l.Margin = New Thickness(25, 0, 20, 0)
        l.FontWeight = FontWeights.Bold
        l.MarkerStyle = TextMarkerStyle.None
        Dim ri As Recipes.RecipeIngredient
        ' Both this loop and the method loop stop at Count - 2, so the last entry of each list is
        ' not printed.
        For i = 0 To re.recipeingredientlist.Count - 2
            ri = re.recipeingredientlist.Item(i)
            ' Only lines with a numeric real quantity are rescaled, so text-only amounts print as
            ' stored.
            If ri.realquantity <> 0.0 Then Recipes.ConvertToNewQuantity(ri, newqty)
            li = New ListItem
            pm = New Paragraph
            If ri.quantity <> "" Then pm.Inlines.Add(ri.quantity & " ")
            If ri.measurementunitname <> "" Then pm.Inlines.Add(ri.measurementunitname & " ")
            pm.Inlines.Add(ri.ingredientname)
            If ri.preparation <> "" Then pm.Inlines.Add(", " & ri.preparation)
            li.Blocks.Add(pm)
            l.ListItems.Add(li)
        Next
        flowdoc.Blocks.Add(l)
        l = New List
        l.Margin = New Thickness(25, 25, 20, 0)
        Dim m As Recipes.RecipeMethod
        For i = 0 To re.recipemethodlist.Count - 2
            m = re.recipemethodlist.Item(i)
            li = New ListItem
            pm = New Paragraph
            pm.Inlines.Add(m.description)
            li.Blocks.Add(pm)
            l.ListItems.Add(li)
        Next
        flowdoc.Blocks.Add(l)
        pm = New Paragraph
        With pm
            .Margin = New Thickness(25, 15, 0, 0)
            bi = New Bold
            bi.Inlines.Add("Number Served: ")
            pm.Inlines.Add(bi)
            pm.Inlines.Add(re.recipeheader.numberofpeople.ToString)
        End With
        flowdoc.Blocks.Add(pm)
        If re.recipeheader.hardcopylocation <> "" Then
            pm = New Paragraph
            With pm
                .Margin = New Thickness(25, 0, 0, 0)
                bi = New Bold
                bi.Inlines.Add("Recipe Location: ")
                pm.Inlines.Add(bi)
                pm.Inlines.Add(re.recipeheader.hardcopylocation)
            End With
            flowdoc.Blocks.Add(pm)
            pm = New Paragraph
            ' A blank paragraph after the location adds space below the recipe.
            pm.Inlines.Add("  ")
            flowdoc.Blocks.Add(pm)
        End If
        Return True
    End Function
End Class
