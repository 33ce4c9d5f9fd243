' Keeps the measurement units in a shared in-memory list and reads and writes them through stored
' procedures on the shared connection conn and reader rdr, reporting errors in the shared msg.
' Each unit can link to one unit up and one unit down, with a source and a target quantity for
' each link. A link id of 0 means no link and is stored as null. Quantities are held as strings,
' converted with DecimalToFraction when read and with QtyToDecimal when written.
' ReadMeasurementUnits must run first, because GetMuFromList, IsMeasurementUnitInList and
' InsertNewMeasurementUnit use measurementunitlist.
Imports System.Data.OleDb
Imports System.Data
Imports System.Collections.ObjectModel

Public Class MeasurementUnit
    Implements System.ICloneable

    Private _measurementunitid As Integer
    Private _measurementunitname As String
    Private _measurementunitplural As String
    Private _sourceqtyup As String
    Private _targetqtyup As String
    ''' <summary>
    ''' Id of the linked unit up, or 0 for none; sourceqtyup and targetqtyup hold the quantities for
    ''' that link.
    ''' </summary>
    Private _muupid As Integer
    Private _sourceqtydown As String
    Private _targetqtydown As String
    Private _mudownid As Integer
    ''' <summary>
    ''' Not filled by ReadMeasurementUnits and not used by the database methods here.
    ''' </summary>
    Private _measurementunitdisplay As String
    ''' <summary>
    ''' Rebuilt by ReadMeasurementUnits and appended to by InsertNewMeasurementUnit.
    ''' </summary>
    Public Shared measurementunitlist As ObservableCollection(Of MeasurementUnit)

    Public Property measurementunitid() As Integer
        Get
            Return _measurementunitid
        End Get
        Set(ByVal Value As Integer)
            _measurementunitid = Value
        End Set
    End Property
    Public Property measurementunitname() As String
        Get
            Return _measurementunitname
        End Get
        Set(ByVal Value As String)
            _measurementunitname = Value
        End Set
    End Property
    Public Property measurementunitplural() As String
        Get
            Return _measurementunitplural
        End Get
        Set(ByVal Value As String)
            _measurementunitplural = Value
        End Set
    End Property
    Public Property sourceqtyup() As String
        Get
            Return _sourceqtyup
        End Get
        Set(ByVal Value As String)
            _sourceqtyup = Value
        End Set
    End Property
    Public Property targetqtyup() As String
        Get
            Return _targetqtyup
        End Get
        Set(ByVal Value As String)
            _targetqtyup = Value
        End Set
    End Property
    Public Property muupid() As Integer
        Get
            Return _muupid
        End Get
        Set(ByVal Value As Integer)
            _muupid = Value
        End Set
    End Property
    Public Property sourceqtydown() As String
        Get
            Return _sourceqtydown
        End Get
        Set(ByVal Value As String)
            _sourceqtydown = Value
        End Set
    End Property
    Public Property targetqtydown() As String
        Get
            Return _targetqtydown
        End Get
        Set(ByVal Value As String)
            _targetqtydown = Value
        End Set
    End Property
    Public Property mudownid() As Integer
        Get
            Return _mudownid
        End Get
        Set(ByVal Value As Integer)
            _mudownid = Value
        End Set
    End Property
    Public Property measurementunitdisplay() As String
        Get
            Return _measurementunitdisplay
        End Get
        Set(ByVal Value As String)
            _measurementunitdisplay = Value
        End Set
    End Property

    ''' <summary>
    ''' Shallow copy through MemberwiseClone. Every field is a string or an integer, so assigning to
    ''' a field of the copy leaves the original's values unchanged.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

    ''' <summary>
    ''' Deletes by the measid argument rather than by this instance's id, and leaves
    ''' measurementunitlist unchanged. Returns True only when exactly one row is deleted.
    ''' </summary>
    Public Function DbDeleteMeasurementUnit(ByVal measid As Integer) As Boolean
        msg = ""
        Dim bnsuccess As Boolean = False
        Dim cmd As New OleDbCommand("DeleteMeasurementUnit", conn)
        cmd.Parameters.AddWithValue("@Meas Id", measid)
        cmd.CommandType = CommandType.StoredProcedure
        Dim rv As Integer = cmd.ExecuteNonQuery()
        If rv = 1 Then
            Return True
        End If
        Return bnsuccess
    End Function

    ''' <summary>
    ''' Linear scan of the shared list that returns Nothing when no unit has the id, so callers must
    ''' check the result before using it.
    ''' </summary>
    Public Shared Function GetMuFromList(ByVal id As Integer) As MeasurementUnit
        Dim m As MeasurementUnit = Nothing
        For Each mu As MeasurementUnit In measurementunitlist
            If mu.measurementunitid = id Then
                m = mu
                Exit For
            End If
        Next
        Return m
    End Function

    '   determine if a MU is being used in a recipe
    Public Function GetMeasurementUnitRecipeCount(ByVal measid As Integer) As Integer
        Dim cmd As New OleDbCommand("MeasurementUnitRecipeCount", conn)
        msg = ""
        Dim CountOfRecipes As Integer
        Dim rv As Integer = -1
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@Meas Id", measid.ToString)
        Try
            rdr = cmd.ExecuteReader()
            While rdr.Read
                CountOfRecipes = rdr.Item("CountOfRecipes")
            End While
            rdr.Close()
        Catch ex As Exception
            If Not rdr Is Nothing Then rdr.Close()
            msg = ex.Message
            GoTo exit_point
        End Try
        Return CountOfRecipes
exit_point:
        Return rv
    End Function

    ''' <summary>
    ''' Inserts this unit, reads its new id back by name, stores it and adds this instance to
    ''' measurementunitlist. Returns the id, or -1 when the insert does not affect exactly one row.
    ''' </summary>
    Public Function InsertNewMeasurementUnit() As Integer
        msg = ""
        Dim newmeasurementunitid As Integer = -1
        Dim cmd As New OleDbCommand("InsertNewMeasurementUnit", conn)
        cmd.Parameters.AddWithValue("@Name", measurementunitname)
        cmd.Parameters.AddWithValue("@Plural", measurementunitplural)
        ' The parameters are bound by position, so their order must match the procedure's
        ' parameter order even though the names differ from those in
        ' UpdateExistingMeasurementUnit.
        cmd.Parameters.AddWithValue("@Source Qty Up", QtyToDecimal(sourceqtyup))
        ' A link id of 0 is sent as null, and ReadMeasurementUnits turns a null link back into 0.
        If muupid = 0 Then
            cmd.Parameters.AddWithValue("@Mu Up", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Mu Up", muupid.ToString)
        End If
        cmd.Parameters.AddWithValue("@Target Qty Up", QtyToDecimal(targetqtyup))
        cmd.Parameters.AddWithValue("@Source Qty Down", QtyToDecimal(sourceqtydown))
        If mudownid = 0 Then
            cmd.Parameters.AddWithValue("@Mu Down", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Mu Down", mudownid.ToString)
        End If
        cmd.Parameters.AddWithValue("@Target Qty Down", QtyToDecimal(targetqtydown))
        cmd.CommandType = CommandType.StoredProcedure
        Dim rv = cmd.ExecuteNonQuery()
        If rv = 1 Then
            'get the id of the new measurementunit
            Dim getidcmd As New OleDbCommand("GetMeasurementUnitId", conn)
            ' The lookup by name relies on unit names being unique, which IsMeasurementUnitInList
            ' can check against the list.
            getidcmd.Parameters.AddWithValue("@Name", measurementunitname)
            getidcmd.CommandType = CommandType.StoredProcedure
            rdr = getidcmd.ExecuteReader()
            rdr.Read()
            measurementunitid = rdr("MeasurementUnitId")
            rdr.Close()
            measurementunitlist.Add(Me)
            Return measurementunitid
        End If
        Return newmeasurementunitid
    End Function

    ''' <summary>
    ''' Same search as IsIngredientInList, run over measurementunitlist. The trimmed, lowercased
    ''' search text is compared with each other unit's lowercased name, then its plural. rd.index
    ''' stays -1 when nothing matches. On a match, rd.searchstring takes the stored spelling and
    ''' rd.plural is 0 for a name match or 1 for a plural match.
    ''' </summary>
    Public Shared Sub IsMeasurementUnitInList(ByRef rd As returndata)

        rd.index = -1
        For i As Integer = 0 To measurementunitlist.Count - 1
            ' skip the measurement unit that is being updated
            If rd.currentid <> measurementunitlist(i).measurementunitid Then
                ' operation is insert or (update and id is not of current measurement unit)

                ' check if search string is = to name or plural
                If rd.searchstring.Trim.ToLower = measurementunitlist(i).measurementunitname.ToLower Then
                    rd.searchstring = measurementunitlist(i).measurementunitname
                    rd.plural = 0
                    rd.index = i
                    Exit For
                ElseIf rd.searchstring.Trim.ToLower = measurementunitlist(i).measurementunitplural.ToLower Then
                    rd.searchstring = measurementunitlist(i).measurementunitplural
                    rd.plural = 1
                    rd.index = i
                End If
            End If
        Next
        Return
    End Sub

    ''' <summary>
    ''' On an error, closes rdr, puts the error text in msg and returns False, keeping any units
    ''' already added to the new list.
    ''' </summary>
    Public Shared Function ReadMeasurementUnits() As Boolean
        Dim cmd As New OleDbCommand("ReadAllMeasurementUnits", conn)
        msg = ""
        Dim s As String
        Dim bnsuccess As Boolean = False
        Try
            measurementunitlist = New ObservableCollection(Of MeasurementUnit)
            cmd.CommandType = CommandType.StoredProcedure
            rdr = cmd.ExecuteReader
            While rdr.Read
                Dim m = New MeasurementUnit
                m.measurementunitid = rdr("MeasurementUnitId")
                m.measurementunitname = rdr("MeasurementUnitName")
                m.measurementunitplural = rdr("MeasurementUnitPlural")
                ' Each quantity is read as text and passed through DecimalToFraction before being
                ' stored on the unit.
                s = rdr("SourceQtyUp").ToString
                m.sourceqtyup = DecimalToFraction(s)
                ' A null link becomes 0, the value that the insert and update methods send back as
                ' null.
                If rdr("MuUp") Is DBNull.Value Then
                    m.muupid = 0
                Else
                    m.muupid = rdr("MuUp")
                End If
                s = rdr("TargetQtyUp").ToString
                m.targetqtyup = DecimalToFraction(s)
                s = rdr("SourceQtyDown").ToString
                m.sourceqtydown = DecimalToFraction(s)
                If rdr("MuDown") Is DBNull.Value Then
                    m.mudownid = 0
                Else
                    m.mudownid = rdr("MuDown")
                End If
                s = rdr("TargetQtyDown").ToString
                m.targetqtydown = DecimalToFraction(s)
                measurementunitlist.Add(m)
            End While
            rdr.Close()
            bnsuccess = True
        Catch ex As Exception
            If Not rdr Is Nothing Then rdr.Close()
            msg = ex.Message
            bnsuccess = False
        End Try
        Return bnsuccess

    End Function

    Public Function UpdateExistingMeasurementUnit() As Integer
        msg = ""
        Dim cmd As New OleDbCommand("UpdateMeasurementUnit", conn)
        cmd.Parameters.AddWithValue("@Name", measurementunitname)
        cmd.Parameters.AddWithValue("@MU Plural", measurementunitplural)
        cmd.Parameters.AddWithValue("@Source Qty Up", QtyToDecimal(sourceqtyup))
        If muupid = 0 Then
            cmd.Parameters.AddWithValue("@Mu Up", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Mu Up", muupid.ToString)
        End If
        cmd.Parameters.AddWithValue("@Target Qty Up", QtyToDecimal(targetqtyup))
        cmd.Parameters.AddWithValue("@Source Qty Down", QtyToDecimal(sourceqtydown))
        If mudownid = 0 Then
            cmd.Parameters.AddWithValue("@Mu Down", DBNull.Value)
        Else
            cmd.Parameters.AddWithValue("@Mu Down", mudownid.ToString)
        End If
        cmd.Parameters.AddWithValue("@Target Qty Down", QtyToDecimal(targetqtydown))
        cmd.Parameters.AddWithValue("@Meas Id", measurementunitid.ToString)
        cmd.CommandType = CommandType.StoredProcedure
        Dim rv As Integer = -1
        rv = cmd.ExecuteNonQuery
        Return rv
    End Function

End Class
