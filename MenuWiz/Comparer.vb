' Sort comparers for ingredient and step records. Each comparer receives plain objects and casts
' them to its record type. The two ingredient comparers build a text key for each side and compare
' the keys with String.Compare. A "Spice" item is keyed as "##" plus its name, and any other item
' as its type followed by its name, so non-spice items group by type and then by name. The step
' comparer orders by step number alone. The ingredient comparers keep their keys in instance
' fields, so each call overwrites the values from the previous call.
Imports System.Collections


Public Class CompareIngredients
    Implements IComparer
    ''' <summary>
    ''' Only index 2 of each array is used; x holds the first item's key and y holds the second
    ''' item's key.
    ''' </summary>
    Private y(2) As String
    Private x(2) As String
    Private s1 As String
    Private s2 As String
    Private total As Integer
    Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
        ' These are implicit casts from Object, so an argument of another type raises
        ' InvalidCastException.
        Dim e1 As IngredientDynamicSQL = a
        Dim e2 As IngredientDynamicSQL = b

        s2 = e1.STYPE
        ' The spice test reads STYPE, but the non-spice key uses ITYPE; for example, ITYPE "Dairy"
        ' with INAME "Milk" gives "DairyMilk", and a spice named "Salt" gives "##Salt".
        Select Case s2
            Case "Spice"
                s1 = "##" + e1.INAME
            Case Else
                s1 = e1.ITYPE + e1.INAME
        End Select
        x(2) = s1
        s2 = e2.STYPE
        Select Case s2
            Case "Spice"
                s1 = "##" + e2.INAME
            Case Else
                s1 = e2.ITYPE + e2.INAME
        End Select
        y(2) = s1

        If e1.ITYPE = e2.ITYPE Then
            total = String.Compare(x(2), y(2))
            Return total
        Else
            total = String.Compare(x(2), y(2))
            Return total
        End If
    End Function

End Class

Public Class CompareStepsbyNumber
    Implements IComparer

    Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
        Dim e1 As StepRecord
        Dim e2 As StepRecord
        Dim x, y As Integer
        e1 = a
        e2 = b

        x = e1.stepnumber
        y = e2.stepnumber

        ' The result is negative when a comes first: steps 3 and 5 give -2, and equal numbers give
        ' 0.
        Return x - y

    End Function

End Class

Public Class fCompareIngredients
    Implements IComparer
    Private y(2) As String
    Private x(2) As String
    Private s1 As String
    Private s2 As String
    Private total As Integer
    Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
        Dim e1 As fRecipeIngredient = a
        Dim e2 As fRecipeIngredient = b

        s2 = e1.ingredienttype
        Select Case s2
            Case "Spice"
                s1 = "##" + e1.ingredientname
            Case Else
                s1 = e1.ingredienttype + e1.ingredientname
        End Select
        x(2) = s1
        s2 = e2.ingredienttype
        Select Case s2
            Case "Spice"
                s1 = "##" + e2.ingredientname
            Case Else
                s1 = e2.ingredienttype + e2.ingredientname
        End Select
        y(2) = s1

        If e1.ingredienttype = e2.ingredienttype Then
            total = String.Compare(x(2), y(2))
            Return total
        Else
            total = String.Compare(x(2), y(2))
            Return total
        End If
    End Function

End Class

''' <summary>
''' The ingredient fields CompareIngredients keys on.
''' </summary>
Public Class IngredientDynamicSQL
    Public STYPE As String
    Public ITYPE As String
    Public INAME As String
End Class

''' <summary>
''' A step with the number CompareStepsbyNumber orders by.
''' </summary>
Public Class StepRecord
    Public stepnumber As Integer
End Class

''' <summary>
''' The ingredient fields fCompareIngredients keys on.
''' </summary>
Public Class fRecipeIngredient
    Public ingredienttype As String
    Public ingredientname As String
End Class
