''' <summary>
''' Builds a CalculationContext as the host does and runs it through CalculationLib.ICalculator.
''' By default the calibrators give the line Ct = -3.32 * log10(C) + 39.92 on both channels, so a
''' Ct of 23.32 reads back 1e5 and 29.96 reads back 1e3. Every message is its own key's name.
''' </summary>
Friend Class Run

    Public Const IcCt As Double = 23.32
    Public Const TargetCt As Double = 29.96

    ''' <summary>
    ''' Filled by the constructor; tests change it further before calling Calculate.
    ''' </summary>
    Public ReadOnly Context As New CalculationContext

    ''' <summary>
    ''' Each key is stored under Eng and Rus suffixes with its own name as the text, so a test can
    ''' tell which message was chosen by comparing strings.
    ''' </summary>
    Private Shared ReadOnly Messages As String() = {"NoDataErrorMessage", "CalibratorsFailureMessage", "CalibratorFailureMessage", "CalibratorOKMessage", "CalibratorRepeatsMessage", "R2FailureMessage", "EfLowFailureMessage", "EfHighFailureMessage", "ControlOKMessage", "ContaminationMessage", "BminusVKOComment", "SampleReorderComment", "VKOReorderComment"}

    Public Sub New()
        For Each message As String In Messages
            Context.SerieValues(message & "Eng") = message & "Eng"
            Context.SerieValues(message & "Rus") = message & "Rus"
        Next
        ' Series constants behind the tests' worked numbers; a test may overwrite any of them
        ' before Calculate.
        Dim values As New Dictionary(Of String, Object) From {
            {"FailurePos", "+"}, {"FailureNeg", "-"}, {"CorrCoeffMin", 0.98}, {"EffMin", 0.9}, {"EffMax", 1.1},
            {"C_K1Green", 1000000.0}, {"C_K1Yellow", 1000000.0}, {"C_K2Green", 10000.0}, {"C_K2Yellow", 10000.0},
            {"C_VKOmax", 1000.0}, {"CoeffB", 1000.0}, {"LMECoeff", 2.0}, {"CoeffA_0_1", 10.0}, {"CoeffA_0_2", 20.0}, {"CoeffA_1", 40.0},
            {"LinMin0_1ME", 50.0}, {"LinMax0_1ME", 150.0}, {"LinMin0_2ME", 150.0}, {"LinMax0_2ME", 250.0}, {"LinMin1ME", 350.0}, {"LinMax1ME", 450.0},
            {"PC1min", 50.0}, {"PC1max", 200.0}, {"PC2min", 50.0}, {"PC2max", 200.0}}
        For Each value As KeyValuePair(Of String, Object) In values
            Context.SerieValues(value.Key) = value.Value
        Next
        ' Green is the internal-control channel (IsVko True); the bindings IC/VK and HCV/VGS are
        ' the names that appear in control messages.
        Context.ChannelsInfo("Mix1") = New Dictionary(Of String, ChannelInfo) From {
            {"Green", New ChannelInfo With {.Name = "Green", .IsVko = True, .ChannelBinding1 = "IC", .ChannelBinding2 = "VK"}},
            {"Yellow", New ChannelInfo With {.Name = "Yellow", .ChannelBinding1 = "HCV", .ChannelBinding2 = "VGS"}}}
        ' Default reagents: two repeats for each calibrator and one for PC1, PC2 and Bminus.
        ' Kminus and samples exist only when a test adds them.
        Reagent("K1", Measure(20, 20), Measure(20, 20))
        Reagent("K2", Measure(26.64, 26.64), Measure(26.64, 26.64))
        Reagent("PC1", Measure(IcCt, TargetCt))
        Reagent("PC2", Measure(IcCt, TargetCt))
        Reagent("Bminus", Measure(IcCt, Double.NaN))
    End Sub

    ''' <summary>
    ''' A repeat with one point in Mix1 holding only a Ct per channel; NaN marks a Ct not detected.
    ''' </summary>
    Public Shared Function Measure(ByVal green As Double, ByVal yellow As Double, Optional ByVal biomaterial As String = Nothing) As MeasureContext
        Dim point As New PointContext
        point.Channels("Green") = New ChannelContext With {.Values = New Dictionary(Of String, Object) From {{"Ct", green}}}
        point.Channels("Yellow") = New ChannelContext With {.Values = New Dictionary(Of String, Object) From {{"Ct", yellow}}}
        Dim result As New MeasureContext With {.Biomaterial = biomaterial}
        result.Points("Mix1") = point
        Return result
    End Function

    ''' <summary>
    ''' Replaces any list already stored under the name, so a test overrides a default reagent
    ''' wholesale.
    ''' </summary>
    Public Sub Reagent(ByVal name As String, ParamArray repeats As MeasureContext())
        Context.SourceMeasuredValues.ReagentValues(name) = repeats.ToList()
    End Sub

    ''' <summary>
    ''' Samples are appended in call order, which the tests rely on when indexing SamplesResults.
    ''' </summary>
    Public Sub Sample(ByVal biomaterial As String, ByVal green As Double, ByVal yellow As Double)
        Context.SourceMeasuredValues.Samples.Add(Measure(green, yellow, biomaterial))
    End Sub

    Public Function Calculate() As ResultContext
        ' Processed and filtered values are the same object as the source, as in the host example,
        ' so changes made after construction count everywhere.
        Context.ProcessedMeasuredValues = Context.SourceMeasuredValues
        Context.FilteredMeasuredValues = Context.SourceMeasuredValues
        Dim calculator As ICalculator = New Calculator.Calculator()
        Return calculator.Calculate(Context)
    End Function

    ''' <summary>
    ''' The stored TestResult is converted to DigitalTestResult, throwing InvalidCastException if it
    ''' is some other kind.
    ''' </summary>
    Public Shared Function Digital(ByVal result As EndResult, ByVal name As String) As DigitalTestResult
        Return result.TestResults(name)
    End Function

    ''' <summary>ResME and ResCopies both carry the error flag and the message named by key.</summary>
    Public Shared Sub AssertMessage(ByVal result As EndResult, ByVal isError As Boolean, ByVal key As String)
        For Each name As String In {"ResME", "ResCopies"}
            Assert.Equal(isError, Digital(result, name).IsError)
            Assert.Equal(key & "Eng", Digital(result, name).ErrorMessage1)
            Assert.Equal(key & "Rus", Digital(result, name).ErrorMessage2)
        Next
    End Sub

    ''' <summary>
    ''' Reads the Ct the calculator reported, which may differ from the input, as the MinCtParam
    ''' tests show.
    ''' </summary>
    Public Shared Function Ct(ByVal result As EndResult, ByVal channel As String) As Double
        Return result.AdditionalMixResults("Mix1").ChannelResults(channel).Results("Ct")
    End Function

End Class
