' Replacement for the maker's numeric library (NumericalMethods), which can't be had here. It
' holds only what the calculator uses, and hands the fit to MathNet.Numerics.

Namespace Approximation

    ''' <summary>
    ''' Least-squares line y = Slope * x + Intercept through every point added so far. With fewer
    ''' than two points there is no line: Slope and Intercept are 0 and CorrelationCoefficient is
    ''' NaN. A NaN or infinite point is kept as it comes and makes the results NaN.
    ''' </summary>
    Public Class LinearRegression

        Private ReadOnly _x As New List(Of Double)
        Private ReadOnly _y As New List(Of Double)

        Public Sub Add(ByVal x As Double, ByVal y As Double)
            _x.Add(x)
            _y.Add(y)
        End Sub

        Public ReadOnly Property Slope As Double
            Get
                Return Fitted().Item2
            End Get
        End Property

        Public ReadOnly Property Intercept As Double
            Get
                Return Fitted().Item1
            End Get
        End Property

        Public ReadOnly Property CorrelationCoefficient As Double
            Get
                If _x.Count < 2 Then Return Double.NaN
                Return Correlation.Pearson(_x, _y)
            End Get
        End Property

        ' Intercept, then slope.
        Private Function Fitted() As (Double, Double)
            If _x.Count < 2 Then Return (0.0, 0.0)
            Return Fit.Line(_x.ToArray(), _y.ToArray())
        End Function

    End Class

End Namespace
