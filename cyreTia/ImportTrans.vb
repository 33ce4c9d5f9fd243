Imports System.Data.OleDb

''' <summary>
''' Reads and maintains import translations, which map a name found in imported recipes for a given
''' source to a known ingredient or measurement unit. Every call runs a stored procedure on
''' DbCommon.conn and reports failures through DbCommon.dberrormsg.
''' </summary>
Public Class ImportTrans
    ''' <summary>
    ''' The ByRef parameter of the same name in GetImportTranslations hides this field, so that
    ''' method fills only what the caller passes in.
    ''' </summary>
    Public translatelist As List(Of ImportTranslations)
    ''' <summary>
    ''' Returns True only when exactly one row was deleted. Zero rows, several rows or an exception
    ''' give False, with the exception text in dberrormsg.
    ''' </summary>
    Function DeleteImportTranslation(tid As Integer) As Boolean
        Dim rc As Boolean = False
        DbCommon.dberrormsg = ""
        Try
            Dim cmd = New OleDbCommand("DeleteImportTranslation", DbCommon.conn)
            ' OleDb binds stored-procedure parameters by position rather than name, so the order
            ' of AddWithValue calls must match the procedure.
            cmd.Parameters.AddWithValue("@Trans Id", tid.ToString)
            cmd.CommandType = CommandType.StoredProcedure
            Dim delcnt As Integer
            delcnt = cmd.ExecuteNonQuery
            If delcnt = 1 Then
                rc = True
            End If
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try

        Return rc
    End Function
    ''' <summary>
    ''' Deletes every translation pointing at one ingredient. Any row count, including zero, counts
    ''' as success, and only an exception returns False with dberrormsg set.
    ''' </summary>
    Function DeleteIngredientImportTranslation(ingid As Integer) As Boolean
        Dim rc As Boolean = False
        DbCommon.dberrormsg = ""
        Try
            Dim cmd = New OleDbCommand("DeleteIngredientImportTranslation", DbCommon.conn)
            cmd.Parameters.AddWithValue("@Ingredient Id", ingid.ToString)
            cmd.CommandType = CommandType.StoredProcedure
            Dim delcnt As Integer
            delcnt = cmd.ExecuteNonQuery
            If delcnt = 1 Then
                rc = True
            End If
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Exit Function
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Builds a fresh list of all translations for one source. If a read fails, it returns False
    ''' with the rows read so far already in the list.
    ''' </summary>
    Function GetImportTranslations(ByRef source As String, ByRef translatelist As List(Of ImportTrans.ImportTranslations)) As Boolean
        Dim cmd = New OleDbCommand("GetImportTranslations", DbCommon.conn)
        DbCommon.dberrormsg = ""
        translatelist = New List(Of ImportTrans.ImportTranslations)
        cmd.Parameters.AddWithValue("@Source Val", source)
        cmd.CommandType = CommandType.StoredProcedure
        Dim tx As String

        Try
            DbCommon.rdr = cmd.ExecuteReader
            Do While DbCommon.rdr.Read
                Dim imptrans As New ImportTranslations
                imptrans.transid = DbCommon.rdr.Item("TransId")
                imptrans.source = DbCommon.rdr.Item("Source")

                tx = DbCommon.rdr.Item("MWField")
                ' The stored code "I" marks an ingredient, and any other code is treated as a
                ' measurement unit. The full word is kept so later calls can send back its first
                ' letter.
                If tx = "I" Then
                    imptrans.mwfield = "Ingredient"
                    imptrans.ingredientid = DbCommon.rdr.Item("IngredientId")
                    imptrans.ingredientpluralind = DbCommon.rdr.Item("IngredientPluralInd")
                    ' A plural indicator of 0 selects the singular name column, and any other
                    ' value selects the plural column.
                    If imptrans.ingredientpluralind = 0 Then
                        imptrans.ingredientname = DbCommon.rdr.Item("IngredientName")
                    Else
                        imptrans.ingredientname = DbCommon.rdr.Item("Plural")
                    End If
                Else
                    imptrans.mwfield = "Measurement Unit"
                    imptrans.measurementunitid = DbCommon.rdr.Item("MeasurementUnitId")
                    imptrans.measurementunitpluralind = DbCommon.rdr.Item("MeasurementPluralInd")
                    If imptrans.measurementunitpluralind = 0 Then
                        imptrans.measurementunitname = DbCommon.rdr.Item("MeasurementUnitName")
                    Else
                        imptrans.measurementunitname = DbCommon.rdr.Item("MeasurementUnitPlural")
                    End If
                End If
                imptrans.importname = DbCommon.rdr.Item("ImportName")
                translatelist.Add(imptrans)
            Loop
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
            Exit Function
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Finds the id of the translation with the same source, field type and import name, or returns
    ''' -1 when there is none. Errors are not caught here and reach the caller.
    ''' </summary>
    Function GetImportTranslationId(it As ImportTranslations) As Integer
        Dim tid = -1
        Dim cmd = New OleDbCommand("GetImportTranslationId", DbCommon.conn)
        cmd.Parameters.AddWithValue("@Src", it.source)
        ' Sends "I" for "Ingredient" and "M" for "Measurement Unit", matching the codes that
        ' GetImportTranslations reads back.
        cmd.Parameters.AddWithValue("@MW Field", it.mwfield.Substring(0, 1))
        cmd.Parameters.AddWithValue("@Import Name", it.importname)
        cmd.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = cmd.ExecuteReader
        If DbCommon.rdr.Read() Then tid = DbCommon.rdr.Item("TransId")
        DbCommon.rdr.Close()
        Return tid
    End Function
    ''' <summary>
    ''' Returns the count from the procedure's last row, or 0 when no row comes back. It returns -1
    ''' with dberrormsg set on error.
    ''' </summary>
    Function GetIngredientImportTranslationCount(ingid As Integer) As Integer
        Dim cnt As Integer
        Dim cmd = New OleDbCommand("GetIngredientImportTranslationCount", DbCommon.conn)
        DbCommon.dberrormsg = ""

        Dim rc As Integer = -1
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Ingredient Id", ingid.ToString)
        Try
            DbCommon.rdr = cmd.ExecuteReader
            Do While DbCommon.rdr.Read
                cnt = DbCommon.rdr.Item("CountOfIngredients")
            Loop
        Catch ex As Exception
            DbCommon.dberrormsg = "Error reading import translation count. " & ex.Message
            Return rc
        End Try
        Return cnt
    End Function
    ''' <summary>
    ''' Returns the number of rows inserted. On an exception it returns 0 with the message in
    ''' dberrormsg.
    ''' </summary>
    Function InsertImportTranslation(it As ImportTranslations) As Integer
        Dim num As Integer
        Dim cmd = New OleDbCommand("InsertImportTranslation", DbCommon.conn)
        DbCommon.dberrormsg = ""
        cmd.Parameters.AddWithValue("@Src", it.source)
        cmd.Parameters.AddWithValue("@MW Field", it.mwfield.Substring(0, 1))
        cmd.Parameters.AddWithValue("@Import Name", it.importname)
        ' An id of 0 is stored as NULL, so a unit translation leaves the ingredient column empty
        ' and the reverse.
        If it.measurementunitid = 0 Then
            cmd.Parameters.AddWithValue("@Measurement Unit Id", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Measurement Unit Id", it.measurementunitid)
        End If
        cmd.Parameters.AddWithValue("@Measurement Plural Ind", it.measurementunitpluralind)
        If it.ingredientid = 0 Then
            cmd.Parameters.AddWithValue("@Ingredient Id", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Ingredient Id", it.ingredientid)
        End If
        cmd.Parameters.AddWithValue("@Ingredient Plural Ind", it.ingredientpluralind)
        Try
            cmd.CommandType = CommandType.StoredProcedure
            num = cmd.ExecuteNonQuery
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try

        Return num
    End Function
    ''' <summary>
    ''' Rewrites every column of the row whose id is it.transid and returns the rows affected, which
    ''' is 0 on error with dberrormsg set.
    ''' </summary>
    Function UpdateImportTranslation(it As ImportTranslations) As Integer
        Dim num As Integer
        Dim cmd = New OleDbCommand("UpdateImportTranslation", DbCommon.conn)
        DbCommon.dberrormsg = ""
        cmd.Parameters.AddWithValue("@Src", it.source)
        cmd.Parameters.AddWithValue("@MW Field", it.mwfield.Substring(0, 1))
        cmd.Parameters.AddWithValue("@Import Name", it.importname)
        If it.measurementunitid = 0 Then
            cmd.Parameters.AddWithValue("@Measurement Unit Id", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Measurement Unit Id", it.measurementunitid)
        End If
        cmd.Parameters.AddWithValue("@Measurement Plural Ind", it.measurementunitpluralind)
        If it.ingredientid = 0 Then
            cmd.Parameters.AddWithValue("@Ingredient Id", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Ingredient Id", it.ingredientid)
        End If
        cmd.Parameters.AddWithValue("@Ingredient Plural Ind", it.ingredientpluralind)
        ' The id goes last because the parameters are bound by position.
        cmd.Parameters.AddWithValue("@Trans Id", it.transid)
        Try
            cmd.CommandType = CommandType.StoredProcedure
            num = cmd.ExecuteNonQuery
        Catch ex As Exception
            DbCommon.dberrormsg = ex.Message
        End Try

        Return num
    End Function
    Public Class ImportTranslations
    Implements ICloneable
        Public Property transid As Integer
        Public Property source As String
        Public Property mwfield As String
        Public Property importname As String
        Public Property ingredientid As Integer
        Public Property ingredientname As String
        Public Property ingredientpluralind As Integer
        Public Property measurementunitid As Integer
        Public Property measurementunitname As String
        Public Property measurementunitpluralind As Integer
        ''' <summary>
        ''' The copy is shallow, but since every property is a number or an immutable string,
        ''' changing the copy leaves the original as it was.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone

            Return Me.MemberwiseClone()

        End Function
    End Class
End Class
