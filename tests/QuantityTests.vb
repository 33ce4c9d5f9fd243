Imports cyreTia
Imports Xunit

Public Class QuantityTests

    <Fact>
    Public Sub Placeholder()
    End Sub

End Class
