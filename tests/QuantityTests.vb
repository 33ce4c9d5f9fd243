Imports cyreTia
Imports Xunit

''' <summary>
''' The quantity rules that recipes rest on: typed text to a number and a number to its fraction form.
''' </summary>
Public Class QuantityTests

    <Theory>
    <InlineData("2", 2.0F)>
    <InlineData("½", 0.5F)>
    <InlineData("1 ¾", 1.75F)>
    <InlineData("", 0.0F)>
    <InlineData("pinch", -1.0F)>
    <InlineData("1 7/9", -1.0F)>
    Public Sub QtyToDecimalReadsWholeNumbersFractionsAndMixedNumbers(typed As String, expected As Single)
        Assert.Equal(expected, DbCommon.QtyToDecimal(typed))
    End Sub

    <Theory>
    <InlineData("3", "3")>
    <InlineData("0.5", "½")>
    <InlineData("2.75", "2 ¾")>
    <InlineData("0.26", "¼")>
    <InlineData("1.32", "1 ⅓")>
    <InlineData("1.93", "1 11/12")>
    <InlineData("1.99", "2")>
    <InlineData("0.99", "1")>
    <InlineData("0", "")>
    Public Sub DecimalToFractionRoundsToTheNearestTableFraction(qty As String, expected As String)
        Assert.Equal(expected, DbCommon.DecimalToFraction(qty))
    End Sub

End Class
