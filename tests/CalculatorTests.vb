''' <summary>
''' One test per job of Calculator.Calculate, each through CalculationLib.ICalculator as the host
''' calls it. Expected values are worked out from the inputs in the comments beside them.
''' </summary>
Public Class CalculatorTests

    ''' <summary>
    ''' Shorthand for a Ct that was not detected, passed straight into Run.Measure.
    ''' </summary>
    Private Shared ReadOnly NaN As Double = Double.NaN

    <Fact>
    Public Sub Calibration_FitsEachChannelThroughK1AndK2()
        ' Run starts with K1 at Ct 20 and K2 at Ct 26.64 on both channels, two repeats each.
        Dim run As New Run
        ' Moving only the yellow calibrators to 1e5 and 1e3 keeps the same Cts and slope but
        ' shifts the yellow intercept, so the two channels must be fitted separately.
        run.Context.SerieValues("C_K1Yellow") = 100000.0
        run.Context.SerieValues("C_K2Yellow") = 1000.0
        Dim result As ResultContext = run.Calculate()

        Assert.Equal(E_RunStatus.NoErrors, result.RunStatus)
        ' K = (26.64 - 20) / (4 - 6) = -3.32 on both; B = 20 + 3.32 * 6 = 39.92 for green, and
        ' 20 + 3.32 * 5 = 36.6 for yellow, whose calibrators are at 1e5 and 1e3.
        For Each channel In {("Green", 39.92, 6.0, 4.0), ("Yellow", 36.6, 5.0, 3.0)}
            Dim values As Dictionary(Of String, Double) = result.AdditionalMixResults("Mix1").ChannelResults(channel.Item1).Results
            ' K and B are expected exactly in the mix results, but only to nine decimals on the
            ' graph line below.
            Assert.Equal(-3.32, values("K"))
            Assert.Equal(channel.Item2, values("B"))
            Assert.Equal(1.0, values("CorrCoeff"))
            ' 10 ^ (1 / 3.32) - 1 is about 1.0009, which matches 1.0 at two decimals.
            Assert.Equal(1.0, values("Efficiency"), 2)
            ' One graph per channel, keyed by the channel name followed by "Calibration".
            Dim graph As GraphContext = result.Graphs(channel.Item1 & "Calibration")
            Dim line As GraphComponents.GraphLine = graph.Components("CalibrationLine")
            Assert.Equal(-3.32, line.K, 9)
            Assert.Equal(channel.Item2, line.B, 9)
            Dim points As List(Of GraphComponents.GraphPoint) = graph.Components("CalibrationPoints").Points
            ' Each repeat is one point, X the log10 of its calibrator concentration and Y its Ct,
            ' with the K1 repeats before the K2 repeats.
            Dim expected As Double(,) = {{channel.Item3, 20}, {channel.Item3, 20}, {channel.Item4, 26.64}, {channel.Item4, 26.64}}
            Assert.Equal(4, points.Count)
            For i As Integer = 0 To 3
                Assert.Equal(expected(i, 0), points(i).X, 9)
                Assert.Equal(expected(i, 1), points(i).Y)
            Next
        Next
        ' Every calibrator repeat passes, with the OK message on both ResME and ResCopies.
        For Each name As String In {"K1", "K2"}
            Assert.Equal(2, result.ReagentResults(name).Count)
            For Each repeat As EndResult In result.ReagentResults(name)
                Run.AssertMessage(repeat, False, "CalibratorOKMessage")
            Next
        Next
    End Sub

    <Fact>
    Public Sub NoCtAnywhere_IsNoDataErrorWithoutResults()
        Dim run As New Run
        ' Every reagent, Kminus included, and the one sample lack a Ct on both channels.
        For Each name As String In {"K1", "K2", "PC1", "PC2", "Bminus", "Kminus"}
            run.Reagent(name, Run.Measure(NaN, NaN))
        Next
        run.Sample("Plasma", NaN, NaN)
        Dim result As ResultContext = run.Calculate()

        Assert.Equal(E_RunStatus.Error, result.RunStatus)
        Assert.Equal("NoDataErrorMessageEng", result.ErrorMessage1)
        Assert.Equal("NoDataErrorMessageRus", result.ErrorMessage2)
        ' With no Ct at all the calculator stops at the run error and adds no reagent or sample
        ' results.
        Assert.Empty(result.ReagentResults)
        Assert.Empty(result.SamplesResults)
    End Sub

    <Fact>
    Public Sub CalibratorRepeatWithoutCt_FailsItAndEveryLaterRepeat()
        Dim run As New Run
        ' Only K1's second repeat lacks a green Ct; K2 keeps its default, valid Cts.
        run.Reagent("K1", Run.Measure(20, 20), Run.Measure(NaN, 20))
        Dim result As ResultContext = run.Calculate()

        Assert.Equal(E_RunStatus.Error, result.RunStatus)
        Assert.Equal("CalibratorsFailureMessageEng", result.ErrorMessage1)
        Assert.Equal("CalibratorsFailureMessageRus", result.ErrorMessage2)
        ' The repeat before the missing Ct stays OK, while the missing one and both K2 repeats
        ' fail.
        Run.AssertMessage(result.ReagentResults("K1")(0), False, "CalibratorOKMessage")
        Run.AssertMessage(result.ReagentResults("K1")(1), True, "CalibratorFailureMessage")
        For Each repeat As EndResult In result.ReagentResults("K2")
            Run.AssertMessage(repeat, True, "CalibratorFailureMessage")
        Next
        ' The failed calibration computes no control from either line, the intact yellow one too.
        Dim pc1 As EndResult = result.ReagentResults("PC1")(0)
        ' PC1 is not flagged as an error, yet its HCV concentration is NaN.
        Assert.False(Run.Digital(pc1, "ResME").IsError)
        Assert.True(Double.IsNaN(pc1.AdditionalResults("cDNA_HCV")))
    End Sub

    <Fact>
    Public Sub CorrelationBelowMinimum_FailsBothCalibrators()
        Dim run As New Run
        ' Points (6, 19), (6, 21), (4, 26), (4, 27.28): Sxy = -13.28, Sxx = 4, Syy = 46.9088, so
        ' the slope stays -3.32 and r = -13.28 / Sqrt(4 * 46.9088) = -0.9695, below 0.98.
        run.Reagent("K1", Run.Measure(19, 19), Run.Measure(21, 21))
        run.Reagent("K2", Run.Measure(26, 26), Run.Measure(27.28, 27.28))
        Dim result As ResultContext = run.Calculate()

        ' r itself is about -0.96949; the stored coefficient is expected as its magnitude rounded
        ' to four decimals.
        Assert.Equal(0.9695, result.AdditionalMixResults("Mix1").ChannelResults("Green").Results("CorrCoeff"))
        Assert.Equal(E_RunStatus.Error, result.RunStatus)
        ' This run message is the singular CalibratorFailureMessage, not the plural one used when
        ' a Ct is missing.
        Assert.Equal("CalibratorFailureMessageEng", result.ErrorMessage1)
        For Each repeat As EndResult In result.ReagentResults("K1").Concat(result.ReagentResults("K2"))
            Run.AssertMessage(repeat, True, "R2FailureMessage")
        Next
    End Sub

    <Theory>
    <InlineData(27.6, "EfLowFailureMessage")>
    <InlineData(26.2, "EfHighFailureMessage")>
    Public Sub EfficiencyOutsideItsRange_FailsBothCalibrators(ByVal k2Ct As Double, ByVal message As String)
        ' Slope (27.6 - 20) / -2 = -3.8 gives 10 ^ (1 / 3.8) - 1 = 0.833 < 0.9; slope -3.1 gives
        ' 1.102 > 1.1.
        Dim run As New Run
        ' K1 stays at its default Ct 20, so only k2Ct moves the slope.
        run.Reagent("K2", Run.Measure(k2Ct, k2Ct), Run.Measure(k2Ct, k2Ct))
        Dim result As ResultContext = run.Calculate()

        Assert.Equal(E_RunStatus.Error, result.RunStatus)
        Assert.Equal("CalibratorFailureMessageEng", result.ErrorMessage1)
        For Each repeat As EndResult In result.ReagentResults("K1").Concat(result.ReagentResults("K2"))
            Run.AssertMessage(repeat, True, message)
        Next
    End Sub

    <Theory>
    <InlineData("K1")>
    <InlineData("K2")>
    Public Sub CalibratorWithOneRepeat_IsRepeatsError(ByVal calibrator As String)
        Dim run As New Run
        ' Dropping the second repeat leaves the named calibrator with a single one, while the
        ' other keeps two.
        run.Context.SourceMeasuredValues.ReagentValues(calibrator).RemoveAt(1)
        Dim result As ResultContext = run.Calculate()

        Assert.Equal(E_RunStatus.Error, result.RunStatus)
        Assert.Equal("CalibratorRepeatsMessageEng", result.ErrorMessage1)
        Assert.Equal("CalibratorRepeatsMessageRus", result.ErrorMessage2)
    End Sub

    <Fact>
    Public Sub MinCtParam_RejectsCtAtOrBelowItsChannelMinimum()
        Dim run As New Run
        ' The parameter is text of channel=minimum pairs separated by semicolons.
        run.Context.SerieValues("MinCtParam") = "Green=10; Yellow=15"
        ' Yellow 15 equals its minimum and is rejected; green 23.32 and the second sample's 12 and
        ' 15.5 lie above their minimums and stay.
        run.Sample("Plasma", Run.IcCt, 15)
        run.Sample("Plasma", 12, 15.5)
        Dim result As ResultContext = run.Calculate()

        Assert.Equal(E_RunStatus.NoErrors, result.RunStatus)
        Dim rejected As EndResult = result.SamplesResults(0)
        ' A rejected Ct is reported as positive infinity, not NaN.
        Assert.Equal(Double.PositiveInfinity, Run.Ct(rejected, "Yellow"))
        ' Undetermined, so the yellow concentration is 0 and L = 0 falls below LinMin 50.
        Assert.Equal(0, rejected.AdditionalResults("cDNA_HCV"))
        Assert.Equal(E_DigitalResultPrefix._LessThan, Run.Digital(rejected, "ResME").Prefix)
        Assert.Equal(12, Run.Ct(result.SamplesResults(1), "Green"))
        Assert.Equal(15.5, Run.Ct(result.SamplesResults(1), "Yellow"))
    End Sub

    <Theory>
    <InlineData("")>
    <InlineData("Green; =5; Yellow=; a=b=c")>
    Public Sub MinCtParamWithoutUsablePair_LeavesEveryCt(ByVal minCtParam As String)
        Dim run As New Run
        run.Context.SerieValues("MinCtParam") = minCtParam
        run.Sample("Plasma", 5, 5)
        Dim result As ResultContext = run.Calculate()

        ' Ct 5 survives because no minimum was parsed for either channel.
        Assert.Equal(5, Run.Ct(result.SamplesResults(0), "Green"))
        Assert.Equal(5, Run.Ct(result.SamplesResults(0), "Yellow"))
    End Sub

    <Fact>
    Public Sub Kminus_CtOnBoundChannelIsContamination()
        Dim run As New Run
        ' A single Kminus repeat with the internal control detected and a yellow Ct of 30.
        run.Reagent("Kminus", Run.Measure(Run.IcCt, 30))
        Dim kminus As DigitalTestResult = Run.Digital(run.Calculate().ReagentResults("Kminus")(0), "ResME")

        Assert.True(kminus.IsError)
        Assert.StartsWith("ContaminationMessageEng", kminus.ErrorMessage1)
        ' The message lists each channel with a Ct by its ChannelBinding1 and the FailurePos sign,
        ' while ErrorMessage2 uses ChannelBinding2.
        Assert.Contains("IC+, HCV+", kminus.ErrorMessage1)
        Assert.Contains("VK+, VGS+", kminus.ErrorMessage2)
    End Sub

    <Fact>
    Public Sub Kminus_VkoAloneOrNoCt_IsControlOK()
        Dim run As New Run
        ' The first repeat detects only the internal control; the second detects nothing.
        run.Reagent("Kminus", Run.Measure(Run.IcCt, NaN), Run.Measure(NaN, NaN))
        Dim kminus As List(Of EndResult) = run.Calculate().ReagentResults("Kminus")

        Dim vko As DigitalTestResult = Run.Digital(kminus(0), "ResME")
        Assert.False(vko.IsError)
        Assert.StartsWith("ControlOKMessageEng", vko.ErrorMessage1)
        ' Even a passing control names the detected channel, here Green's ChannelBinding1 with
        ' "+".
        Assert.Contains("IC+", vko.ErrorMessage1)
        Run.AssertMessage(kminus(1), False, "ControlOKMessage")
    End Sub

    <Fact>
    Public Sub Bminus_ContaminationLowInternalControlOrOK()
        Dim run As New Run
        ' Green Ct 35 reads back 10 ^ ((35 - 39.92) / -3.32) = 30, below C_VKOmax 1000.
        run.Reagent("Bminus", Run.Measure(Run.IcCt, 30), Run.Measure(35, NaN), Run.Measure(Run.IcCt, NaN))
        Dim bminus As List(Of EndResult) = run.Calculate().ReagentResults("Bminus")

        ' The first repeat has a yellow Ct of 30 with the internal control detected, so its
        ' message names HCV+ but no IC-.
        Dim contamination As DigitalTestResult = Run.Digital(bminus(0), "ResCopies")
        Assert.True(contamination.IsError)
        Assert.StartsWith("ContaminationMessageEng", contamination.ErrorMessage1)
        Assert.Contains("HCV+", contamination.ErrorMessage1)
        Assert.DoesNotContain("IC-", contamination.ErrorMessage1)
        ' The second repeat's low internal control gives a comment that is not an error.
        Run.AssertMessage(bminus(1), False, "BminusVKOComment")
        ' The third repeat detects only the internal control and passes.
        Run.AssertMessage(bminus(2), False, "ControlOKMessage")
    End Sub

    <Theory>
    <InlineData(150.0, 300.0)>
    <InlineData(10.0, 90.0)>
    Public Sub PositiveControls_PassOnlyStrictlyInsideTheirBounds(ByVal pc2Min As Double, ByVal pc2Max As Double)
        ' L = 1e3 / 1e5 * CoeffB 1000 * CoeffA_0_1 10 = 100: inside PC1's (50, 200), outside PC2's.
        Dim run As New Run
        ' Only PC2's bounds change; PC1 keeps (50, 200) from Run.
        run.Context.SerieValues("PC2min") = pc2Min
        run.Context.SerieValues("PC2max") = pc2Max
        ' The second PC1 repeat has a green Ct of 35, which is 30 copies, below C_VKOmax 1000, so
        ' it fails its internal control.
        run.Reagent("PC1", Run.Measure(Run.IcCt, Run.TargetCt), Run.Measure(35, Run.TargetCt))
        Dim result As ResultContext = run.Calculate()

        Dim pc1 As EndResult = result.ReagentResults("PC1")(0)
        Run.AssertMessage(pc1, False, "ControlOKMessage")
        Assert.Equal(100, Run.Digital(pc1, "ResME").Result)
        ' ResCopies is ResME times LMECoeff 2.
        Assert.Equal(200, Run.Digital(pc1, "ResCopies").Result)
        Run.AssertMessage(result.ReagentResults("PC1")(1), True, "VKOReorderComment")
        ' PC2 gets the same L = 100 from Run's default measure, which lies outside both bound
        ' pairs tried.
        Run.AssertMessage(result.ReagentResults("PC2")(0), True, "SampleReorderComment")
    End Sub

    <Fact>
    Public Sub Samples_UseTheDilutionAndLinearRangeOfTheirBiomaterial()
        ' L = C_Yellow 1e3 / C_Green 1e5 * CoeffB 1000 * A: A 10 for Plasma and any other text,
        ' 20 for Plasma_0_2, 40 for Plasma_1, each inside its own linear range only.
        Dim run As New Run
        run.Sample("Plasma", Run.IcCt, Run.TargetCt)
        run.Sample("Plasma_0_2", Run.IcCt, Run.TargetCt)
        run.Sample("Plasma_1", Run.IcCt, Run.TargetCt)
        ' Serum exercises the fallback to the 0_1 linear range (50, 150), where L = 100 fits.
        run.Sample("Serum", Run.IcCt, Run.TargetCt)
        Dim samples As List(Of EndResult) = run.Calculate().SamplesResults

        Dim expected As Double() = {100, 200, 400, 100}
        For i As Integer = 0 To 3
            Assert.Equal(E_DigitalResultPrefix.None, Run.Digital(samples(i), "ResME").Prefix)
            Assert.Equal(expected(i), Run.Digital(samples(i), "ResME").Result)
            Assert.Equal(expected(i) * 2, Run.Digital(samples(i), "ResCopies").Result)
            Assert.False(Run.Digital(samples(i), "ResME").IsError)
            ' IcCt reads back 1e5 and TargetCt 1e3 on the default line; these are the
            ' concentrations reported for IC and HCV.
            Assert.Equal(100000, samples(i).AdditionalResults("cDNA_IC"))
            Assert.Equal(1000, samples(i).AdditionalResults("cDNA_HCV"))
            Assert.Equal(Run.TargetCt, Run.Ct(samples(i), "Yellow"))
        Next
    End Sub

    <Fact>
    Public Sub Samples_OutsideTheLinearRangeOrWithFailingInternalControl()
        Dim run As New Run
        ' Yellow Ct 26.64 reads back 10 ^ ((26.64 - 39.92) / -3.32) = 1e4 on the default line.
        run.Sample("Plasma", Run.IcCt, 26.64)
        run.Sample("Plasma", Run.IcCt, NaN)
        run.Sample("Plasma", 35, Run.TargetCt)
        Dim samples As List(Of EndResult) = run.Calculate().SamplesResults

        ' C_Yellow 1e4 gives L = 1000, above LinMax 150: "> 150", copies Round(150 * 2).
        Assert.Equal(E_DigitalResultPrefix._GreaterThan, Run.Digital(samples(0), "ResME").Prefix)
        ' The result is clamped to the range limit itself.
        Assert.Equal(150, Run.Digital(samples(0), "ResME").Result)
        Assert.Equal(E_DigitalResultPrefix._GreaterThan, Run.Digital(samples(0), "ResCopies").Prefix)
        Assert.Equal(300, Run.Digital(samples(0), "ResCopies").Result)
        ' No yellow Ct gives L = 0, below LinMin 50: "< 50", copies 100.
        Assert.Equal(E_DigitalResultPrefix._LessThan, Run.Digital(samples(1), "ResME").Prefix)
        Assert.Equal(50, Run.Digital(samples(1), "ResME").Result)
        Assert.Equal(100, Run.Digital(samples(1), "ResCopies").Result)
        ' An internal control at 30 copies, below C_VKOmax 1000, fails and nothing is computed.
        Run.AssertMessage(samples(2), True, "VKOReorderComment")
        Assert.True(Double.IsNaN(Run.Digital(samples(2), "ResME").Result))
    End Sub

End Class
