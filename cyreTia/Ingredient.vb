' Holds the ingredient table in memory and writes ingredient changes through stored procedures on
' the shared connection conn, reading results with the shared reader rdr. ReadIngredients fills
' the shared ingredientlist. IsIngredientInList and VerifyIngredientFields search that list for
' duplicate names and plurals before an insert or update. Store locations are handled separately:
' ReadIngredientLocations loads ingredientlocationlist, InsertIngredientLocations writes that list
' under a given id, and DeleteIngredientLocations removes the stored rows. On its normal path,
' each method that opens rdr closes it before returning.
Imports System.Data.OleDb
Imports System.Data
Imports System.Collections.ObjectModel
Imports System.Collections.Generic

Public Class Ingredient
    Implements System.ICloneable

    ''' <summary>
    ''' Set by VerifyIngredientFields to the message of the first check that fails, and left
    ''' unchanged when every check passes.
    ''' </summary>
    Public imsg As String
    ''' <summary>
    ''' Shared by all instances. ReadIngredients must load it before InsertNewIngredient or
    ''' IsIngredientInList use it.
    ''' </summary>
    Public Shared ingredientlist As ObservableCollection(Of Ingredient)
    ''' <summary>
    ''' Nothing until ReadIngredientLocations or a caller sets it, and InsertIngredientLocations
    ''' needs it set.
    ''' </summary>
    Public ingredientlocationlist As ObservableCollection(Of IngredientLocation)
    Private _ingredientid As Integer
    Private _ingredientname As String
    Private _plural As String
    ''' <summary>
    ''' Sent to the database as the integer it holds, with no mapping to null.
    ''' </summary>
    Private _appearsinshoppinglist As Integer
    Private _noningredient As Integer
    Private _preferredbrand As String
    Private _defaultquantity As String
    Private _displayname As String

    Public Property ingredientid() As Integer
        Get
            Return _ingredientid
        End Get
        Set(ByVal Value As Integer)
            _ingredientid = Value
        End Set
    End Property
    Public Property ingredientname() As String
        Get
            Return _ingredientname
        End Get
        Set(ByVal Value As String)
            _ingredientname = Value
        End Set
    End Property
    Public Property plural() As String
        Get
            Return _plural
        End Get
        Set(ByVal Value As String)
            _plural = Value
        End Set
    End Property
    Public Property appearsinshoppinglist() As Integer
        Get
            Return _appearsinshoppinglist
        End Get
        Set(ByVal Value As Integer)
            _appearsinshoppinglist = Value
        End Set
    End Property
    Public Property noningredient() As Integer
        Get
            Return _noningredient
        End Get
        Set(ByVal Value As Integer)
            _noningredient = Value
        End Set
    End Property
    Public Property preferredbrand() As String
        Get
            Return _preferredbrand
        End Get
        Set(ByVal Value As String)
            _preferredbrand = Value
        End Set
    End Property
    Public Property defaultquantity() As String
        Get
            Return _defaultquantity
        End Get
        Set(ByVal Value As String)
            _defaultquantity = Value
        End Set
    End Property
    Public Property displayname() As String
        Get
            Return _displayname
        End Get
        Set(ByVal Value As String)
            _displayname = Value
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone copies shallowly, so the clone shares the original's ingredientlocationlist
    ''' collection.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' An empty list writes nothing and returns True. The loop stops at the first call that does
    ''' not affect exactly one row and returns False, leaving rows from earlier iterations in place.
    ''' </summary>
    Public Function InsertIngredientLocations(ByVal newid As Integer) As Boolean

        Dim cmd As OleDbCommand
        Dim bnsuccess As Boolean = False

        For Each ingloc As IngredientLocation In ingredientlocationlist
            ' OleDb binds stored-procedure parameters by position, so the order of the
            ' AddWithValue calls must match the procedure's parameter order.
            cmd = New OleDbCommand("InsertIngredientLocation", conn)

            cmd.Parameters.AddWithValue("@InId", newid.ToString)
            ' A section id of 0 means no section and is stored as null; ReadIngredientLocations
            ' turns a null section back into 0.
            If ingloc.storesectionid = 0 Then
                cmd.Parameters.AddWithValue("@Section Id", DBNull.Value)
            Else
                cmd.Parameters.AddWithValue("@Section Id", ingloc.storesectionid.ToString)
            End If
            cmd.Parameters.AddWithValue("@Store Id", ingloc.storeid.ToString)
            cmd.CommandType = CommandType.StoredProcedure
            Dim rv As Integer = cmd.ExecuteNonQuery
            If rv <> 1 Then
                bnsuccess = False
                GoTo exit_point
            End If
        Next
        Return True

exit_point:
        Return bnsuccess
    End Function

    ''' <summary>
    ''' Any non-negative row count counts as success, so an ingredient with no stored locations (0
    ''' rows deleted) still returns True.
    ''' </summary>
    Public Function DeleteIngredientLocations() As Boolean
        Dim bnsuccess As Boolean = False
        Dim cmd As New OleDbCommand("DeleteIngredientLocations", conn)
        cmd.Parameters.AddWithValue("@InId", ingredientid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Dim rv As Integer = cmd.ExecuteNonQuery()
        If rv > -1 Then
            Return True
        End If
        Return bnsuccess
    End Function

    ''' <summary>
    ''' Only the ingredient row is deleted, not its locations. Returns True only when exactly one
    ''' row is removed; a database error sets the shared msg and returns False.
    ''' </summary>
    Public Function DeleteIngredientOnly() As Boolean
        Dim bnsuccess As Boolean = False
        Dim cmd As New OleDbCommand("DeleteIngredient", conn)
        cmd.Parameters.AddWithValue("@InId", ingredientid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Try
            Dim rv As Integer = cmd.ExecuteNonQuery()
            If rv = 1 Then
                bnsuccess = True
                GoTo exit_point
            End If
        Catch ex As Exception
            msg = "Error while deleting ingredient. " + ex.Message
        End Try
exit_point:
        Return bnsuccess
    End Function

    ''' <summary>
    ''' Returns the new id after reading it back by name into ingredientid and adding this same
    ''' instance to ingredientlist. Returns -1 without touching the list when the insert does not
    ''' affect exactly one row.
    ''' </summary>
    Public Function InsertNewIngredient() As Integer
        Dim newingredientid As Integer = -1
        Dim cmd As New OleDbCommand("InsertNewIngredient", conn)
        cmd.Parameters.AddWithValue("@Name", ingredientname)
        ' In VB, comparing a String to Nothing with = is true for both Nothing and an empty
        ' string, so a blank plural, brand or quantity is stored as null.
        If plural = Nothing Then
            cmd.Parameters.AddWithValue("@IPlural", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@IPlural", plural)
        End If
        cmd.Parameters.AddWithValue("@Shopping list", appearsinshoppinglist)
        cmd.Parameters.AddWithValue("@Non ingredient", noningredient)
        If preferredbrand = Nothing Then
            cmd.Parameters.AddWithValue("@Pref brand", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Pref brand", preferredbrand)
        End If
        If defaultquantity = Nothing Then
            cmd.Parameters.AddWithValue("@Default Quantity", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Default Quantity", defaultquantity)
        End If
        cmd.CommandType = CommandType.StoredProcedure

        Dim rv = cmd.ExecuteNonQuery()
        If rv <> 1 Then
            GoTo exit_point
        End If
        'get the id of the new ingredient
        Dim getidcmd As New OleDbCommand("GetIngredientId", conn)
        ' The lookup is by name, so it relies on names being unique, which the duplicate checks in
        ' VerifyIngredientFields guard.
        getidcmd.Parameters.AddWithValue("@Name", ingredientname)
        getidcmd.CommandType = CommandType.StoredProcedure
        rdr = getidcmd.ExecuteReader()
        rdr.Read()
        ingredientid = rdr("IngredientId")
        rdr.Close()
        ingredientlist.Add(Me)
        Return ingredientid

exit_point:
        Return newingredientid
    End Function

    ''' <summary>
    ''' Reports through rd. rd.index is -1 when nothing matches; otherwise it is the matching
    ''' entry's position, with rd.plural set to 0 or 1 and rd.searchstring replaced by the stored
    ''' spelling. The first entry that matches ends the search.
    ''' </summary>
    Public Sub IsIngredientInList(ByRef rd As returndata)

        rd.index = -1
        For i As Integer = 0 To ingredientlist.Count - 1
            ' skip the ingredient that is being updated
            If rd.currentid <> ingredientlist(i).ingredientid Then
                ' operation is insert or (update and id is not of current ingredient)

                ' check if search string is = to name or plural
                If rd.searchstring.Trim.ToLower = ingredientlist(i).ingredientname.ToLower Then
                    ' Example: a search for ' TOMATO ' trims and lowercases to 'tomato' and
                    ' matches an entry named 'Tomato', so rd gets plural 0, searchstring 'Tomato'
                    ' and that entry's index.
                    rd.plural = 0
                    rd.searchstring = ingredientlist(i).ingredientname
                    rd.index = i
                    Exit For
                ElseIf ingredientlist(i).plural IsNot Nothing AndAlso rd.searchstring.Trim.ToLower = ingredientlist(i).plural.ToLower Then
                    rd.plural = 1
                    rd.searchstring = ingredientlist(i).plural
                    rd.index = i
                    Exit For
                End If
            End If
        Next

        Return

    End Sub

    ''' <summary>
    ''' Replaces ingredientlocationlist with the rows for ingid. Database errors are not caught here
    ''' and reach the caller.
    ''' </summary>
    Public Function ReadIngredientLocations(ByVal ingid As Integer) As Boolean
        Dim cmd As New OleDbCommand("ReadIngredientLocations", conn)
        cmd.Parameters.AddWithValue("@Ingredient Id", ingid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        ingredientlocationlist = New ObservableCollection(Of IngredientLocation)
        rdr = cmd.ExecuteReader
        While rdr.Read
            Dim ingloc = New IngredientLocation()
            ingloc.ingredientid = rdr("IngredientId")
            If Not rdr("StoreSectionId") Is DBNull.Value Then
                ingloc.storesectionid = rdr("StoreSectionId")
                ingloc.sectionname = rdr("SectionName")
            End If
            ingloc.storeid = rdr("StoreId")
            ingloc.storename = rdr("StoreName")
            ingredientlocationlist.Add(ingloc)
        End While
        rdr.Close()
        Return True
    End Function

    ''' <summary>
    ''' The list is replaced before reading, so after an error it holds only the rows read so far;
    ''' rdr is then closed and False is returned. displayname is not filled here.
    ''' </summary>
    Public Shared Function ReadIngredients() As Boolean
        Dim cmd As New OleDbCommand("ReadAllIngredients", conn)
        Try
            ingredientlist = New ObservableCollection(Of Ingredient)
            cmd.CommandType = CommandType.StoredProcedure
            rdr = cmd.ExecuteReader
            While rdr.Read
                Dim ing As New Ingredient
                ing.ingredientid = rdr("IngredientId")
                ing.ingredientname = rdr("IngredientName")
                ' A null column leaves the property as Nothing, which the insert and update
                ' methods send back as null.
                If Not rdr("Plural") Is DBNull.Value Then ing.plural = rdr("Plural")
                ing.appearsinshoppinglist = rdr("AppearsInShoppingList")
                ing.noningredient = rdr("NonIngredient")
                If Not rdr("PreferredBrand") Is DBNull.Value Then ing.preferredbrand = rdr("PreferredBrand")
                If Not rdr("DefaultQuantity") Is DBNull.Value Then ing.defaultquantity = rdr("DefaultQuantity")
                ingredientlist.Add(ing)
            End While
            rdr.Close()
        Catch ex As Exception
            If Not rdr Is Nothing Then rdr.Close()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns the ExecuteNonQuery row count, for example 1 after an update or 0 when no row has
    ''' this ingredientid. ingredientlist is not reloaded.
    ''' </summary>
    Public Function UpdateExistingIngredient(ByVal newname As String) As Integer
        ingredientname = newname

        Dim cmd As New OleDbCommand("UpdateIngredient", conn)
        cmd.Parameters.AddWithValue("@Name", ingredientname)
        If plural = Nothing Then
            cmd.Parameters.AddWithValue("@IPlural", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@IPlural", plural)
        End If
        cmd.Parameters.AddWithValue("@Shopping list", appearsinshoppinglist)
        cmd.Parameters.AddWithValue("@Non ingredient", noningredient)
        If preferredbrand = Nothing Then
            cmd.Parameters.AddWithValue("@Pref brand", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Pref brand", preferredbrand)
        End If
        If defaultquantity = Nothing Then
            cmd.Parameters.AddWithValue("@Default Quantity", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Default Quantity", defaultquantity)
        End If
        cmd.Parameters.AddWithValue("@Id", ingredientid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Dim rv As Integer = -1
        rv = cmd.ExecuteNonQuery
        Return rv
    End Function

    ''' <summary>
    ''' iname is the name being entered. Returns False with imsg set on the first failure, checked
    ''' in order: empty name, empty plural, a name used by another ingredient, a plural used by
    ''' another ingredient. Passing ingredientid as currentid keeps the ingredient from matching
    ''' itself.
    ''' </summary>
    Public Function VerifyIngredientFields(ByVal iname As String) As Boolean
        Dim bnsuccess As Boolean = False
        If ingredientname = Nothing Or ingredientname = "" Then
            imsg = "Ingredient not entered."
            GoTo exit_point
        End If
        If plural = Nothing Or plural = "" Then
            imsg = "Ingredient Plural not entered."
            GoTo exit_point
        End If
        Dim nrd As returndata
        '   check if name has changed
        If iname.ToLower <> ingredientname.ToLower Then
            '   name has changed, so look for duplicate name
            nrd = New returndata
            ' Example: renaming 'Onion' to 'onion' changes only case, so this search is skipped;
            ' renaming it to 'Leek' checks 'Leek' against the names and plurals of other
            ' ingredients.
            nrd.searchstring = iname
            nrd.currentid = ingredientid
            IsIngredientInList(nrd)
            '   duplicate, even though the name has changed
            If nrd.index > -1 Then
                imsg = "Duplicate ingredient name. Please enter a different name."
                GoTo exit_point
            End If
        End If
        '   check if name is equal to plural
        If iname.ToLower <> plural.ToLower Then
            '   plural is not = name, so look for duplicate plural
            nrd = New returndata
            ' Skipped when the plural equals iname ignoring case, for example when both are
            ' 'Fish'.
            nrd.searchstring = plural
            nrd.currentid = ingredientid
            IsIngredientInList(nrd)
            If nrd.index > -1 Then
                imsg = "Duplicate ingredient plural. Please enter a different plural."
                GoTo exit_point
            End If
        End If
        Return True
exit_point:
        Return bnsuccess
    End Function

End Class
