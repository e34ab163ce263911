Imports ESCal3
Imports Xunit

''' <summary>
''' Formulas go through Calculator.Calculate(text, dataType, False), as 011's ESCalculator calls it.
''' </summary>
Public Class CalculatorTests
    <Fact>
    Public Sub Calculate_EvaluatesArithmeticByPrecedence()
        Dim cal As New Calculator
        Assert.Equal("14", cal.Calculate("2+3*4", 0, False))
        Assert.Equal("20", cal.Calculate("(2+3)*4", 0, False))
        Assert.Equal("2.5", cal.Calculate("10/4", 1, False))
        Assert.Equal("True", cal.Calculate("12>3", 4, False))
    End Sub

    <Fact>
    Public Sub Calculate_DispatchesAFunctionToFSet()
        Dim cal As New Calculator
        Assert.Equal("2", cal.Calculate("IF1( 1, 2, 3)", 0, False))
        Assert.Equal("3", cal.Calculate("IF1( 0, 2, 3)", 0, False))
    End Sub
End Class
