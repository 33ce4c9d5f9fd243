' Holds the stores and their layout of aisles and sections, and runs the database reads, inserts,
' updates and deletes for them through stored queries on the shared conn connection and rdr
' reader. ReadAllStores fills storelist and homeshopid. An instance's storeid and storesectionrec
' supply the inputs to the id lookups, inserts and updates, and stmsg carries the last error text.
' Adding an aisle and then a section runs InsertStoreAisle, then GetStoreAisleId to put the new id
' into storesectionrec, then InsertStoreSection and GetStoreSectionId, because the section insert
' and lookup both pass that aisle id. OleDb binds parameters by position, so the order of the
' AddWithValue calls follows the order the stored queries take them.
Imports System.Data.OleDb
Imports System.Collections.ObjectModel

Public Class Shop
    Implements ICloneable

    ''' <summary>
    ''' Filled by ReadAllStores. homeshopid is the store flagged with HomeInd 1, or the first store
    ''' read when none is flagged, or 0 when there are no stores.
    ''' </summary>
    Public Shared storelist As ObservableCollection(Of Shop)
    Public Shared homeshopid As Integer
    ''' <summary>
    ''' Working aisle or section record. The aisle and section insert and update methods read from
    ''' it, and the two id lookups write ids back into it.
    ''' </summary>
    Public storesectionrec As StoreSection
    ''' <summary>
    ''' Filled by ReadStoreSections and deep-copied by Clone.
    ''' </summary>
    Public storesectionslist As ObservableCollection(Of StoreSection)
    Public sectionlist As ObservableCollection(Of StoreSection)
    ''' <summary>
    ''' Error text from the last operation. Most methods clear it first, so an empty value after
    ''' such a call means no error was recorded.
    ''' </summary>
    Public stmsg As String
    Public Property storeid As Integer
    Public Property storename As String
    Public Property homeind As Integer

    ''' <summary>
    ''' Returns 0 at once for section id 0, with no database call. Otherwise it returns the
    ''' NoIngredients count from the query, or -1 with stmsg set when the read fails.
    ''' </summary>
    Public Function CanSectionDelete(sectionid As Integer) As Integer
        Dim irc As Integer
        Dim cmd As OleDbCommand


        If sectionid = 0 Then
            Return 0
        End If

        irc = -1
        cmd = New OleDbCommand("GetSectionIngredientCount", conn)
        stmsg = ""
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Section Id", sectionid)
        Try
            rdr = cmd.ExecuteReader
            rdr.Read()
            irc = rdr("NoIngredients")
        Catch exp As Exception
            stmsg = "Read Ingredient Error " & exp.Message
        End Try

        Return irc
    End Function
    ''' <summary>
    ''' MemberwiseClone copies fields shallowly, so storesectionslist is rebuilt from cloned
    ''' sections and the copy's list can be edited without touching the original. storesectionrec,
    ''' sectionlist and each section's ingredient list are still shared with the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim newshop As Shop
        Dim newsection As StoreSection
        Dim newecopy As StoreSection

        newshop = MemberwiseClone()
        newshop.storesectionslist = New ObservableCollection(Of StoreSection)
        For Each newsection In Me.storesectionslist
            newecopy = newsection.Clone
            newshop.storesectionslist.Add(newecopy)
        Next
        Return newshop
    End Function
    ''' <summary>
    ''' Deletes this store by storeid. Any row count above -1 counts as success, including 0. An
    ''' exception is caught into stmsg and the method returns False.
    ''' </summary>
    Public Function DeleteStore() As Boolean
        Dim rc As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand
        Dim exp As Exception


        rc = False
        stmsg = ""
        cmd = New OleDbCommand("DeleteStore", conn)
        cmd.Parameters.AddWithValue("@Store Id", storeid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Try
            rowcount = cmd.ExecuteNonQuery
            If rowcount > -1 Then
                rc = True
            Else
                stmsg = "Error while deleting store. Store not found"

            End If
        Catch exp
            stmsg = "Error while deleting store. " & exp.Message
            rc = False
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Removes the ingredient placements recorded for this store, with the same success rule and
    ''' error handling as DeleteStore.
    ''' </summary>
    Public Function DeleteStoreIngredientLocations() As Boolean
        Dim rc As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand
        Dim exp As Exception

        rc = False
        stmsg = ""
        cmd = New OleDbCommand("DeleteShopIngredientLocations", conn)
        cmd.Parameters.AddWithValue("@Store Id", storeid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Try
            rowcount = cmd.ExecuteNonQuery
            If rowcount > -1 Then
                rc = True
            Else
                stmsg = "Error while deleting store ingredient locations."

            End If
        Catch exp
            stmsg = "Error deleting store ingredient locations. " & exp.Message
            rc = False
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Deletes one aisle by the id passed in, regardless of storeid, following the DeleteStore
    ''' success rule.
    ''' </summary>
    Public Function DeleteStoreAisle(storeisleid As Integer) As Boolean
        Dim rc As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand
        Dim exp As Exception

        rc = False
        stmsg = ""
        cmd = New OleDbCommand("DeleteStoreIsle", conn)
        cmd.Parameters.AddWithValue("@Store Isle Id", storeisleid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Try
            rowcount = cmd.ExecuteNonQuery
            If rowcount > -1 Then
                rc = True
            Else
                stmsg = "Error while deleting store isle."

            End If
        Catch exp
            stmsg = "Error while delete store isle. " & exp.Message
            rc = False
        End Try
        Return rc
    End Function
    ''' <summary>
    ''' Deletes one section by the id passed in, with the same success rule and error handling.
    ''' </summary>
    Public Function DeleteStoreSection(storesectionid As Integer) As Boolean
        Dim rc As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand
        Dim exp As Exception

        rc = False
        stmsg = ""
        cmd = New OleDbCommand("DeleteStoreSection", conn)
        cmd.Parameters.AddWithValue("@Store Section Id", storesectionid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Try
            rowcount = cmd.ExecuteNonQuery
            If rowcount > -1 Then
                rc = True
            Else
                stmsg = "Error while deleting store section."

            End If
        Catch exp
            stmsg = "Error while deleting store section. " & exp.Message
            rc = False
        End Try
        Return rc
    End Function

    ''' <summary>
    ''' Assigning to the function name sets the return value, so -1 stands unless the read reaches
    ''' IngCnt.
    ''' </summary>
    Public Function GetIngredientCount() As Integer
        Dim cmd As OleDbCommand

        cmd = New OleDbCommand("GetShopIngredientLocationCount", conn)
        stmsg = ""
        GetIngredientCount = -1
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        Try
            rdr = cmd.ExecuteReader
            rdr.Read()
            GetIngredientCount = rdr("IngCnt")
        Catch exp As Exception
            stmsg = "Read Ingredient Error " & exp.Message
        End Try

    End Function

    ''' <summary>
    ''' InsertStoreDb does not set storeid, so this lookup by storename supplies it. Only the first
    ''' matching row is used, and errors reach the caller.
    ''' </summary>
    Public Function GetStoreId() As Boolean
        Dim cmd As OleDbCommand

        cmd = New OleDbCommand("GetStoreId", conn)
        cmd.Parameters.AddWithValue("@Store Name", storename)
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        rdr.Read()
        storeid = rdr("StoreId")
        Return True
    End Function
    ''' <summary>
    ''' Fills storesectionrec.storeisleid from the aisle name within this store. For a newly
    ''' inserted aisle it must run before InsertStoreSection or GetStoreSectionId, because both pass
    ''' that id.
    ''' </summary>
    Public Function GetStoreAisleId() As Boolean
        Dim cmd As OleDbCommand

        cmd = New OleDbCommand("GetStoreIsleId", conn)
        cmd.Parameters.AddWithValue("@Isle Name", storesectionrec.storeislename)
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        rdr.Read()
        storesectionrec.storeisleid = rdr("StoreIsleId")
        Return True
    End Function
    ''' <summary>
    ''' Fills storesectionrec.storesectionid by matching the section name, store id and aisle id
    ''' together.
    ''' </summary>
    Public Function GetStoreSectionId() As Boolean
        Dim cmd As OleDbCommand

        cmd = New OleDbCommand("GetStoreSectionId", conn)
        cmd.Parameters.AddWithValue("@Section Name", storesectionrec.sectionname)
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        cmd.Parameters.AddWithValue("@Isle Id", storesectionrec.storeisleid)
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        rdr.Read()
        storesectionrec.storesectionid = rdr("StoreSectionId")
        Return True
    End Function

    ''' <summary>
    ''' Adds a store named storename, sending Home Ind as "1" when shind is True and "0" otherwise.
    ''' Returns the affected row count, or -1 with stmsg set if the insert throws.
    ''' </summary>
    Public Function InsertStoreDb(shind As Boolean) As Integer
        Dim rowcount As Integer
        Dim cmd As OleDbCommand
        Dim exp As Exception

        stmsg = ""
        cmd = New OleDbCommand("InsertStore", conn)
        cmd.CommandType = CommandType.StoredProcedure
        rowcount = -1
        cmd.Parameters.AddWithValue("@Store Name", storename)
        If shind = True Then
            cmd.Parameters.AddWithValue("@Home Ind", "1")
        Else
            cmd.Parameters.AddWithValue("@Home Ind", "0")
        End If
        Try
            rowcount = cmd.ExecuteNonQuery
            Return rowcount
        Catch exp
            stmsg = "Add New Store Error" & exp.Message
        End Try
        Return rowcount
    End Function

    Public Function InsertStoreAisle() As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand

        stmsg = ""
        ' An empty or Nothing aisle name means there is no aisle to add, so True is returned with
        ' no database call; VB's = treats Nothing as equal to "". Exceptions from the insert below
        ' are not caught and reach the caller.
        If storesectionrec.storeislename = "" Then
            Return True
        End If
        cmd = New OleDbCommand("InsertStoreIsle", conn)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        cmd.Parameters.AddWithValue("@Isle Name", storesectionrec.storeislename)
        cmd.Parameters.AddWithValue("@Shopping Sequence", storesectionrec.shoppingsequence.ToString)
        rowcount = cmd.ExecuteNonQuery
        ' Success means exactly one inserted row.
        If rowcount <> 1 Then
            stmsg = "Insert shop isle failed."
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Inserts storesectionrec as a section of this store under its storeisleid. It uses the same
    ''' empty-name shortcut and one-row rule as InsertStoreAisle.
    ''' </summary>
    Public Function InsertStoreSection() As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand

        stmsg = ""
        If storesectionrec.sectionname = "" Then
            Return True
        End If
        cmd = New OleDbCommand("InsertStoreSection", conn)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        cmd.Parameters.AddWithValue("@Store Isle Id", storesectionrec.storeisleid)
        cmd.Parameters.AddWithValue("@Shopping Sequence", storesectionrec.shoppingsequence.ToString)
        cmd.Parameters.AddWithValue("@Section Name", storesectionrec.sectionname)
        rowcount = cmd.ExecuteNonQuery
        If rowcount <> 1 Then
            stmsg = "Insert shop section failed."
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Rebuilds storelist from every store row and sets homeshopid. When several rows carry HomeInd
    ''' 1, the last one read wins.
    ''' </summary>
    Public Shared Function ReadAllStores() As Boolean
        Dim shoprec As Shop
        Dim cmd As New OleDbCommand("ReadAllStores", conn)


        storelist = New ObservableCollection(Of Shop)
        homeshopid = 0
        cmd.CommandType = CommandType.StoredProcedure
        rdr = cmd.ExecuteReader
        While rdr.Read
            shoprec = New Shop
            shoprec.storeid = rdr("StoreId")
            shoprec.storename = rdr("StoreName")
            shoprec.homeind = rdr("HomeInd")
            If shoprec.homeind = 1 Then
                homeshopid = shoprec.storeid
            End If

            storelist.Add(shoprec)
        End While
        rdr.Close()
        ' With stores of id 4 and id 7, both HomeInd 0, homeshopid becomes 4. With no stores it
        ' stays 0.
        If homeshopid = 0 AndAlso storelist.Count > 0 Then
            homeshopid = storelist(0).storeid
        End If
        Return True
    End Function
    ''' <summary>
    ''' Builds storesectionslist for the store id passed in, not the storeid property. When
    ''' includeisles is True, an aisle header row is inserted wherever a row's aisle id differs from
    ''' the previous row's; the header is a clone with rectype isle. Rows with aisle ids 3, 3, 5
    ''' yield isle 3, section, section, isle 5, section, so headers group sections only as far as
    ''' the query returns rows of the same aisle together. Errors go to stmsg, and the method still
    ''' returns True.
    ''' </summary>
    Public Function ReadStoreSections(storeid As Integer, includeisles As Boolean) As Boolean
        Dim cmd As OleDbCommand
        Dim ssrec As StoreSection
        Dim storesectioncopy As StoreSection
        Dim exp As Exception
        Dim storeisleid As Integer

        cmd = New OleDbCommand("ReadSelectedStoreSections", conn)
        stmsg = ""
        ' A null aisle id becomes 0, not -1, so the first row gets a header unless its aisle id is
        ' itself -1.
        storeisleid = -1
        storesectionslist = New ObservableCollection(Of StoreSection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        Try
            rdr = cmd.ExecuteReader
            While rdr.Read
                ssrec = New StoreSection
                ssrec.storesectionid = rdr("StoreSectionId")
                If rdr("StoreIsleId") Is DBNull.Value Then
                    ssrec.storeisleid = 0
                Else
                    ssrec.storeisleid = rdr("StoreIsleId")
                End If
                ssrec.shoppingsequence = rdr("ShoppingSequence")
                ssrec.sectionname = rdr("SectionName")
                If rdr("StoreIsleName") Is DBNull.Value Then
                    ' A null aisle name stays Nothing rather than becoming an empty string.
                    ssrec.storeislename = Nothing
                Else
                    ssrec.storeislename = rdr("StoreIsleName")
                End If
                ssrec.rectype = storerectype.section
                If includeisles = True Then
                    If Not ssrec.storeisleid = storeisleid Then
                        storesectioncopy = ssrec.Clone
                        storesectioncopy.rectype = storerectype.isle
                        storeisleid = ssrec.storeisleid
                        storesectionslist.Add(storesectioncopy)
                    End If
                End If
                ' A row with section id -1 adds no section entry. Its aisle header may already
                ' have been added, which leaves an aisle with no sections listed.
                If Not ssrec.storesectionid = -1 Then
                    storesectionslist.Add(ssrec)
                End If
            End While
        Catch exp
            stmsg = "Error reading store section details. " & exp.Message
        End Try


        Return True

    End Function

    ''' <summary>
    ''' Writes storename and homeind back for storeid. It returns True even when the update throws,
    ''' so only stmsg shows a failure.
    ''' </summary>
    Public Function UpdateStoreDb() As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand
        Dim exp As Exception

        stmsg = ""
        cmd = New OleDbCommand("UpdateStore", conn)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Name", storename)
        cmd.Parameters.AddWithValue("@HomeInd", homeind)
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        Try
            rowcount = cmd.ExecuteNonQuery
        Catch exp
            stmsg = "Update Store error. " & exp.Message
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Updates the aisle in storesectionrec, matched by both storeid and storeisleid. Exactly one
    ''' changed row is success, and exceptions reach the caller.
    ''' </summary>
    Public Function UpdateStoreAisle() As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand

        stmsg = ""
        cmd = New OleDbCommand("UpdateStoreIsle", conn)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Isle Name", storesectionrec.storeislename)
        cmd.Parameters.AddWithValue("@Shopping Sequence", storesectionrec.shoppingsequence.ToString)
        cmd.Parameters.AddWithValue("@Store Id", storeid)
        cmd.Parameters.AddWithValue("@Store Isle Id", storesectionrec.storeisleid)
        rowcount = cmd.ExecuteNonQuery
        If rowcount <> 1 Then
            stmsg = "Update store isle failed"
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Updates the name, sequence and aisle of the section in storesectionrec, matched by its
    ''' storesectionid alone, under the same one-row rule.
    ''' </summary>
    Public Function UpdateStoreSection() As Boolean
        Dim rowcount As Integer
        Dim cmd As OleDbCommand

        stmsg = ""
        cmd = New OleDbCommand("UpdateStoreSection", conn)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Store Isle Id", storesectionrec.storeisleid)
        cmd.Parameters.AddWithValue("@Shopping Sequence", storesectionrec.shoppingsequence.ToString)
        cmd.Parameters.AddWithValue("@Section Name", storesectionrec.sectionname)
        cmd.Parameters.AddWithValue("@Store Section Id", storesectionrec.storesectionid)
        rowcount = cmd.ExecuteNonQuery
        If rowcount <> 1 Then
            stmsg = "Update shop section failed"
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' One row of a store layout. It is a section, or an aisle header built by ReadStoreSections
    ''' when rectype is storerectype.isle, and sectioningredientlist holds the ingredients placed in
    ''' it.
    ''' </summary>
    Public Class StoreSection
        Implements ICloneable
        Public sectioningredientlist As ObservableCollection(Of StoreSectionIngredient)

        Public Property storesectionid As Integer
        Public Property storeisleid As Integer
        Public Property shoppingsequence As Integer
        Public Property sectionname As String
        Public Property storeislename As String
        Public Property rectype As Integer
        ''' <summary>
        ''' A shallow copy, so the clone shares sectioningredientlist with the original.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone

            Return MemberwiseClone()

        End Function

        ''' <summary>
        ''' Inserts one location per ingredient, using each ingredient's own storesectionid and the
        ''' given store id. It stops at the first insert that does not affect exactly one row and
        ''' leaves earlier inserts in place. An empty list returns True.
        ''' </summary>
        Public Function InsertNewLocations(storeid As Integer) As Boolean
            Dim rowcount As Integer
            Dim cmd As OleDbCommand

            Dim rc As Boolean = False
            For Each ingrec As StoreSectionIngredient In sectioningredientlist
                cmd = New OleDbCommand("InsertIngredientLocation", conn)
                cmd.Parameters.AddWithValue("@InId", ingrec.ingredientid.ToString)
                cmd.Parameters.AddWithValue("@Section Id", ingrec.storesectionid.ToString)
                cmd.Parameters.AddWithValue("@Store Id", storeid.ToString)
                cmd.CommandType = CommandType.StoredProcedure
                rowcount = cmd.ExecuteNonQuery
                If rowcount <> 1 Then
                    rc = False
                    Return rc
                End If

            Next
            Return True

        End Function
        ''' <summary>
        ''' Replaces sectioningredientlist with the ingredients located in this section, stamping
        ''' each with this section's id.
        ''' </summary>
        Public Function ReadSelectedIngredientLocations() As Boolean
            Dim cmd As OleDbCommand
            Dim sslrec As StoreSectionIngredient

            cmd = New OleDbCommand("ReadSelectedIngredientLocations", conn)
            cmd.Parameters.AddWithValue("@Store Section Id", storesectionid)
            sectioningredientlist = New ObservableCollection(Of StoreSectionIngredient)
            cmd.CommandType = CommandType.StoredProcedure
            rdr = cmd.ExecuteReader
            While rdr.Read
                sslrec = New StoreSectionIngredient
                sslrec.ingredientid = rdr("IngredientId")
                sslrec.ingredientname = rdr("IngredientName")
                sslrec.storesectionid = storesectionid
                sectioningredientlist.Add(sslrec)
            End While

            Return True

        End Function

        ''' <summary>
        ''' Moves ingrec from its current section, sent as the old id, to this section, and returns
        ''' False unless exactly one row changed. ingrec is not modified, so its storesectionid
        ''' still holds the old value afterwards.
        ''' </summary>
        Public Function UpdateIngredientLocation(ByRef ingrec As StoreSectionIngredient) As Boolean

            Dim rowcount As Integer
            Dim cmd As OleDbCommand

            cmd = New OleDbCommand("UpdateIngredientLocation", conn)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@Store Section Id", storesectionid)
            cmd.Parameters.AddWithValue("@Ingredient Id", ingrec.ingredientid)
            cmd.Parameters.AddWithValue("@Old Section Id", ingrec.storesectionid)
            rowcount = cmd.ExecuteNonQuery
            If Not rowcount = 1 Then
                Return False
            End If

            Return True

        End Function


        ''' <summary>
        ''' Holds an ingredient's id, its name and the section it sits in, each backed by a private
        ''' field.
        ''' </summary>
        Public Class StoreSectionIngredient
            Private m_ingredientid As Integer
            Private m_storesectionid As Integer
            Private m_ingredientname As String

            Public Property ingredientid As Integer
                Get
                    Return m_ingredientid
                End Get
                Set(value As Integer)
                    m_ingredientid = value
                End Set
            End Property
            Public Property storesectionid As Integer
                Get
                    Return m_storesectionid
                End Get
                Set(value As Integer)
                    m_storesectionid = value
                End Set
            End Property
            Public Property ingredientname As String
                Get
                    Return m_ingredientname
                End Get
                Set(value As String)
                    m_ingredientname = value
                End Set
            End Property

        End Class
    End Class
End Class
