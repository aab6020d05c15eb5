Imports VelveTra.ContractManagement
Imports Xunit

Public Class HaunchWidthTests

    ' CON-17: the arithmetic in the code's own comment, and the branch where the angles are equal.
    <Theory>
    <InlineData(100.0, 60.0, 30.0, 200.0, 216.0)>
    <InlineData(100.0, 50.0, 50.0, 200.0, 268.0)>
    Public Sub CON17_HaunchWidth(length As Double, a As Double, b As Double, depth As Double, expected As Double)
        Dim nesting As New ContractNesting("admin", "")
        Assert.Equal(expected, nesting.CalculateHaunchWidth(length, a, b, depth))
    End Sub

End Class
