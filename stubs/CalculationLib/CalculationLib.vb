' Stand-in for the host program's plug-in API (CalculationLib), which can't be had here. It
' holds only the types and members that the calculator uses; the host itself is not rebuilt.
' Every collection is created with its object, since the calculator adds to them at once.

Public Interface ICalculator
    Function Calculate(ByVal context As CalculationContext) As ResultContext
End Interface

Public Enum E_RunStatus
    NoErrors = 0
    [Error] = 1
End Enum

Public Enum E_DigitalResultPrefix
    None = 0
    _LessThan = 1
    _GreaterThan = 2
End Enum

Public Enum E_Sex
    NotDetermined = 0
End Enum

Public Class ChannelInfo
    Public Name As String
    Public IsVko As Boolean
    Public ChannelBinding1 As String
    Public ChannelBinding2 As String
End Class

Public Class ChannelContext
    ' A Dictionary(Of String, Object) holding "Ct" As Double and "FluorescenceValues" As Double().
    Public Values As Object
End Class

Public Class PointContext
    Public Channels As New Dictionary(Of String, ChannelContext)
End Class

Public Class MeasureContext
    Public Points As New Dictionary(Of String, PointContext)
    Public Age As Double
    Public Sex As E_Sex
    Public Biomaterial As String
End Class

Public Class MeasuredValues
    Public RunValues As New Dictionary(Of String, Object)
    Public ReagentValues As New Dictionary(Of String, List(Of MeasureContext))
    Public Samples As New List(Of MeasureContext)
End Class

Public Class CalculationContext
    Public SerieValues As New Dictionary(Of String, Object)
    Public ChannelsInfo As New Dictionary(Of String, Dictionary(Of String, ChannelInfo))
    Public SourceMeasuredValues As New MeasuredValues
    Public ProcessedMeasuredValues As New MeasuredValues
    Public FilteredMeasuredValues As New MeasuredValues
End Class

Public Class TestResult
    Public IsError As Boolean
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
End Class

Public Class DigitalTestResult
    Inherits TestResult
    Public Result As Double
    Public Prefix As E_DigitalResultPrefix
End Class

Public Class AdditionalResultForChannel
    Public Results As New Dictionary(Of String, Double)
End Class

Public Class AdditionalResultForMix
    Public ChannelResults As New Dictionary(Of String, AdditionalResultForChannel)
End Class

Public Class EndResult
    Public TestResults As New Dictionary(Of String, TestResult)
    Public AdditionalResults As New Dictionary(Of String, Double)
    Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
End Class

Public Class GraphContext
    ' Holds a GraphComponents.GraphLine and a GraphComponents.GraphPoints by name.
    Public Components As New Dictionary(Of String, Object)
End Class

Public Class ResultContext
    Public RunStatus As E_RunStatus
    Public ErrorMessage1 As String
    Public ErrorMessage2 As String
    Public ReagentResults As New Dictionary(Of String, List(Of EndResult))
    Public SamplesResults As New List(Of EndResult)
    Public AdditionalMixResults As New Dictionary(Of String, AdditionalResultForMix)
    Public Graphs As New Dictionary(Of String, GraphContext)
End Class

Namespace GraphComponents

    Public Class GraphLine
        Public K As Double
        Public B As Double
    End Class

    Public Class GraphPoint
        Public X As Double
        Public Y As Double
    End Class

    Public Class GraphPoints
        Public Points As New List(Of GraphPoint)
    End Class

End Namespace
