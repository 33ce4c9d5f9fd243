' Loads meal types from the ReadMealTypes stored procedure into a shared observable list, one
' MealType per row carrying its id and name plus a selection flag that is not read from the
' database.
Imports System.Collections.ObjectModel
Imports System.Data.OleDb

Public Class MealType


    ''' <summary>
    ''' Shared by every instance and rebuilt by ReadMealTypes; it is Nothing until that method first
    ''' runs.
    ''' </summary>
    Public Shared mealtypelist As ObservableCollection(Of MealType)

    Private _isselected As Boolean
    Public Property isselected As Boolean
        Get
            Return _isselected
        End Get
        Set(value As Boolean)
            _isselected = value
        End Set
    End Property

    Private _mealtypeid As Integer
    Public Property mealtypeid As Integer
        Get
            Return _mealtypeid
        End Get
        Set(value As Integer)
            _mealtypeid = value
        End Set
    End Property

    Private _mealtypename As String
    Public Property mealtypename As String
        Get
            Return _mealtypename
        End Get
        Set(value As String)
            _mealtypename = value
        End Set
    End Property


    ''' <summary>
    ''' Each call assigns a new collection instead of clearing the old one, so anything bound to the
    ''' previous instance keeps its old rows. Needs DbCommon.conn open, and database errors are not
    ''' caught.
    ''' </summary>
    Public Shared Function ReadMealTypes() As Boolean
        Dim mt As MealType
        Dim selectcmd As OleDbCommand

        selectcmd = New OleDbCommand("ReadMealTypes", DbCommon.conn)
        mealtypelist = New ObservableCollection(Of MealType)

        selectcmd.CommandType = CommandType.StoredProcedure
        DbCommon.rdr = selectcmd.ExecuteReader
        Do While DbCommon.rdr.Read
            mt = New MealType
            mt.mealtypeid = DbCommon.rdr("MealTypeId")
            mt.mealtypename = DbCommon.rdr("MealTypeName")
            mealtypelist.Add(mt)
        Loop
        DbCommon.rdr.Close()

        Return True

    End Function

End Class
