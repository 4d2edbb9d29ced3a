' Turns one run's Ct readings into per-tube quantities, control verdicts, a run status and green
' and yellow calibration graphs. Calculate copies series parameters into SerieData, repacks three
' measurement sets into RunResultsData trees, calls ExecuteCalculate and copies the EndResultsData
' it returns into a ResultContext. ExecuteCalculate can push early Ct values to infinity, fits Ct
' against log10 concentration from the K1 and K2 calibrators, checks both fits, then scores
' Kminus, Bminus, PC1, PC2 and the samples. Scoring converts Ct to concentration only when both
' fits passed; otherwise tubes keep NaN and the run status carries the error.
Imports CalculationLib
Imports NumericalMethods
Imports System.Text
''' <summary>
''' The class has no fields of its own. Every method works only on its arguments and on the objects
''' it builds and returns, so one call leaves nothing behind for the next. The nested classes
''' further down form the internal model: Calculate fills it from the CalculationLib context,
''' ExecuteCalculate and its helpers read and write it, and Calculate translates it back into
''' CalculationLib result types at the end.
''' </summary>
Public Class Calculator
    Implements ICalculator

    ''' <summary>
    ''' Entry point required by ICalculator, working in three stages: read the series parameters,
    ''' repack the measurements, then translate the results. The single call to ExecuteCalculate in
    ''' the middle does all the scoring. Keyed lookups on the context are guarded by ContainsKey, so
    ''' an absent reagent group or parameter is skipped rather than failing. The context itself, its
    ''' SerieValues, the three measured-value sets, their Samples collections and ChannelsInfo must
    ''' not be Nothing. A new ResultContext is built on every call.
    ''' </summary>
    Public Function Calculate(ByVal context As CalculationLib.CalculationContext) As CalculationLib.ResultContext Implements CalculationLib.ICalculator.Calculate

        ' Every numeric field starts at 0 and every text field at Nothing. Each line below copies
        ' one parameter only when its key is present, so a missing key silently keeps the default.
        ' For example, a missing C_K1Green leaves 0, and AddCalibrationPoint then plots log10(0),
        ' which is negative infinity, for every K1 repeat on the green channel.
        Dim serieValue As New SerieData

        ' CType converts the boxed dictionary value to the field's type, so a value stored as a
        ' Double or as a convertible string both work; a value that cannot be converted throws
        ' InvalidCastException and aborts the whole calculation. CorrCoeffMin is the lower limit
        ' for the absolute correlation coefficient that CheckCalibratorsRegression demands of each
        ' calibration line.
        If (context.SerieValues.ContainsKey("CorrCoeffMin")) Then serieValue.CorrCoeffMin = CType(context.SerieValues("CorrCoeffMin"), Double)
        ' Message texts come in Eng and Rus pairs. Throughout this class the Eng-named text goes
        ' to the first message slot (RunComment1, ErrorMessage1) and the Rus-named text to the
        ' second, so a new message needs both keys here and both fields in SerieData to keep the
        ' two languages in step.
        If (context.SerieValues.ContainsKey("ContaminationMessageRus")) Then serieValue.ContaminationMessageRus = CType(context.SerieValues("ContaminationMessageRus"), String)
        If (context.SerieValues.ContainsKey("NoDataErrorMessageEng")) Then serieValue.NoDataErrorMessageEng = CType(context.SerieValues("NoDataErrorMessageEng"), String)
        If (context.SerieValues.ContainsKey("CalibratorsFailureMessageEng")) Then serieValue.CalibratorsFailureMessageEng = CType(context.SerieValues("CalibratorsFailureMessageEng"), String)
        If (context.SerieValues.ContainsKey("ControlOKMessageEng")) Then serieValue.ControlOKMessageEng = CType(context.SerieValues("ControlOKMessageEng"), String)
        If (context.SerieValues.ContainsKey("R2FailureMessageEng")) Then serieValue.R2FailureMessageEng = CType(context.SerieValues("R2FailureMessageEng"), String)
        If (context.SerieValues.ContainsKey("CalibratorOKMessageRus")) Then serieValue.CalibratorOKMessageRus = CType(context.SerieValues("CalibratorOKMessageRus"), String)
        If (context.SerieValues.ContainsKey("CalibratorOKMessageEng")) Then serieValue.CalibratorOKMessageEng = CType(context.SerieValues("CalibratorOKMessageEng"), String)
        If (context.SerieValues.ContainsKey("ContaminationMessageEng")) Then serieValue.ContaminationMessageEng = CType(context.SerieValues("ContaminationMessageEng"), String)
        If (context.SerieValues.ContainsKey("ReactionFailureMessageEng")) Then serieValue.ReactionFailureMessageEng = CType(context.SerieValues("ReactionFailureMessageEng"), String)
        If (context.SerieValues.ContainsKey("CalibratorFailureMessageRus")) Then serieValue.CalibratorFailureMessageRus = CType(context.SerieValues("CalibratorFailureMessageRus"), String)
        If (context.SerieValues.ContainsKey("CalibratorFailureMessageEng")) Then serieValue.CalibratorFailureMessageEng = CType(context.SerieValues("CalibratorFailureMessageEng"), String)
        If (context.SerieValues.ContainsKey("CalibratorsFailureMessageRus")) Then serieValue.CalibratorsFailureMessageRus = CType(context.SerieValues("CalibratorsFailureMessageRus"), String)
        If (context.SerieValues.ContainsKey("R2FailureMessageRus")) Then serieValue.R2FailureMessageRus = CType(context.SerieValues("R2FailureMessageRus"), String)
        ' FailurePos is the suffix written after every channel listed in the Kminus contamination
        ' text, and after the non-VKO channels listed in the Bminus contamination text.
        If (context.SerieValues.ContainsKey("FailurePos")) Then serieValue.FailurePos = CType(context.SerieValues("FailurePos"), String)
        If (context.SerieValues.ContainsKey("ReactionFailureMessageRus")) Then serieValue.ReactionFailureMessageRus = CType(context.SerieValues("ReactionFailureMessageRus"), String)
        If (context.SerieValues.ContainsKey("NoDataErrorMessageRus")) Then serieValue.NoDataErrorMessageRus = CType(context.SerieValues("NoDataErrorMessageRus"), String)
        If (context.SerieValues.ContainsKey("ControlOKMessageRus")) Then serieValue.ControlOKMessageRus = CType(context.SerieValues("ControlOKMessageRus"), String)
        If (context.SerieValues.ContainsKey("SampleReorderCommentEng")) Then serieValue.SampleReorderCommentEng = CType(context.SerieValues("SampleReorderCommentEng"), String)
        If (context.SerieValues.ContainsKey("VKOReorderCommentEng")) Then serieValue.VKOReorderCommentEng = CType(context.SerieValues("VKOReorderCommentEng"), String)
        If (context.SerieValues.ContainsKey("SampleReorderCommentRus")) Then serieValue.SampleReorderCommentRus = CType(context.SerieValues("SampleReorderCommentRus"), String)
        If (context.SerieValues.ContainsKey("VKOReorderCommentRus")) Then serieValue.VKOReorderCommentRus = CType(context.SerieValues("VKOReorderCommentRus"), String)
        ' PC1min and PC1max bound the L value of the PC1 positive control in CalculatePC. Both
        ' bounds are exclusive, so an L exactly equal to either one fails the control and gets the
        ' reorder message.
        If (context.SerieValues.ContainsKey("PC1max")) Then serieValue.PC1max = CType(context.SerieValues("PC1max"), Double)
        If (context.SerieValues.ContainsKey("PC1min")) Then serieValue.PC1min = CType(context.SerieValues("PC1min"), Double)
        ' CoeffA_0_1 is the multiplier A used for samples whose biomaterial is NotDetermined or
        ' Plasma and for both positive controls; CoeffA_1 and CoeffA_0_2, read further down, serve
        ' Plasma_1 and Plasma_0_2 samples.
        If (context.SerieValues.ContainsKey("CoeffA_0_1")) Then serieValue.CoeffA_0_1 = CType(context.SerieValues("CoeffA_0_1"), Double)
        If (context.SerieValues.ContainsKey("BminusVKOCommentRus")) Then serieValue.BminusVKOCommentRus = CType(context.SerieValues("BminusVKOCommentRus"), String)
        If (context.SerieValues.ContainsKey("BminusVKOCommentEng")) Then serieValue.BminusVKOCommentEng = CType(context.SerieValues("BminusVKOCommentEng"), String)
        ' FailureNeg replaces FailurePos after VKO channels in the Bminus binding list, so one
        ' list can show which entries came from the VKO test and which from a determined Ct on
        ' another channel.
        If (context.SerieValues.ContainsKey("FailureNeg")) Then serieValue.FailureNeg = CType(context.SerieValues("FailureNeg"), String)
        If (context.SerieValues.ContainsKey("EfHighFailureMessageEng")) Then serieValue.EfHighFailureMessageEng = CType(context.SerieValues("EfHighFailureMessageEng"), String)
        If (context.SerieValues.ContainsKey("EfHighFailureMessageRus")) Then serieValue.EfHighFailureMessageRus = CType(context.SerieValues("EfHighFailureMessageRus"), String)
        If (context.SerieValues.ContainsKey("EfLowFailureMessageEng")) Then serieValue.EfLowFailureMessageEng = CType(context.SerieValues("EfLowFailureMessageEng"), String)
        If (context.SerieValues.ContainsKey("EfLowFailureMessageRus")) Then serieValue.EfLowFailureMessageRus = CType(context.SerieValues("EfLowFailureMessageRus"), String)
        ' EffMax and EffMin bound the efficiency 10^(-1/slope) - 1 computed in
        ' CheckCalibratorsRegression, bounds included. As a guide, a slope of -3.32 gives about
        ' 1.001 and a slope of -3.6 gives about 0.896.
        If (context.SerieValues.ContainsKey("EffMax")) Then serieValue.EffMax = CType(context.SerieValues("EffMax"), Double)
        If (context.SerieValues.ContainsKey("EffMin")) Then serieValue.EffMin = CType(context.SerieValues("EffMin"), Double)
        ' The LinMin and LinMax pairs are the linear range for each biomaterial, applied in
        ' CalculateSampleResult. A sample whose L falls outside its pair is reported as the nearer
        ' bound with a greater-than or less-than prefix instead of its own value.
        If (context.SerieValues.ContainsKey("LinMin1ME")) Then serieValue.LinMin1ME = CType(context.SerieValues("LinMin1ME"), Double)
        If (context.SerieValues.ContainsKey("LinMax0_1ME")) Then serieValue.LinMax0_1ME = CType(context.SerieValues("LinMax0_1ME"), Double)
        If (context.SerieValues.ContainsKey("LinMax0_2ME")) Then serieValue.LinMax0_2ME = CType(context.SerieValues("LinMax0_2ME"), Double)
        If (context.SerieValues.ContainsKey("LinMax1ME")) Then serieValue.LinMax1ME = CType(context.SerieValues("LinMax1ME"), Double)
        If (context.SerieValues.ContainsKey("LinMin0_1ME")) Then serieValue.LinMin0_1ME = CType(context.SerieValues("LinMin0_1ME"), Double)
        ' CoeffB multiplies the yellow-to-green concentration ratio in CalculateEndResult,
        ' together with the biomaterial factor A, to give the quantity L.
        If (context.SerieValues.ContainsKey("CoeffB")) Then serieValue.CoeffB = CType(context.SerieValues("CoeffB"), Double)
        If (context.SerieValues.ContainsKey("LinMin0_2ME")) Then serieValue.LinMin0_2ME = CType(context.SerieValues("LinMin0_2ME"), Double)
        If (context.SerieValues.ContainsKey("PC2max")) Then serieValue.PC2max = CType(context.SerieValues("PC2max"), Double)
        If (context.SerieValues.ContainsKey("CoeffA_1")) Then serieValue.CoeffA_1 = CType(context.SerieValues("CoeffA_1"), Double)
        If (context.SerieValues.ContainsKey("CoeffA_0_2")) Then serieValue.CoeffA_0_2 = CType(context.SerieValues("CoeffA_0_2"), Double)
        If (context.SerieValues.ContainsKey("PC2min")) Then serieValue.PC2min = CType(context.SerieValues("PC2min"), Double)
        ' The C_K values are the known green and yellow concentrations of calibrators K1 and K2.
        ' AddCalibrationPoint uses log10 of each as the X coordinate of a calibration point, so
        ' they must be positive for the points to be finite; a value of 10000, for instance,
        ' becomes X = 4.
        If (context.SerieValues.ContainsKey("C_K2Yellow")) Then serieValue.C_K2Yellow = CType(context.SerieValues("C_K2Yellow"), Double)
        If (context.SerieValues.ContainsKey("C_K2Green")) Then serieValue.C_K2Green = CType(context.SerieValues("C_K2Green"), Double)
        If (context.SerieValues.ContainsKey("C_K1Green")) Then serieValue.C_K1Green = CType(context.SerieValues("C_K1Green"), Double)
        If (context.SerieValues.ContainsKey("C_K1Yellow")) Then serieValue.C_K1Yellow = CType(context.SerieValues("C_K1Yellow"), Double)
        ' C_VKOmax is compared with the green concentration of a tube: in CalculateBminus a value
        ' below it marks a VKO hit, and in CalculateEndResult a value below it stops the quantity
        ' calculation with the VKO reorder error.
        If (context.SerieValues.ContainsKey("C_VKOmax")) Then serieValue.C_VKOmax = CType(context.SerieValues("C_VKOmax"), Double)
        ' LMECoeff turns an L value, reported as ResME, into the ResCopies figure by plain
        ' multiplication before rounding; with L = 400 and LMECoeff = 2.5 the copies figure is
        ' 1000.
        If (context.SerieValues.ContainsKey("LMECoeff")) Then serieValue.LMECoeff = CType(context.SerieValues("LMECoeff"), Double)
        ' MinCtParam is a text list such as "Green=12;Yellow=14" that FilterCt parses into a
        ' minimum Ct per channel name; Nothing or an empty string turns the filter off entirely.
        If (context.SerieValues.ContainsKey("MinCtParam")) Then serieValue.MinCtParam = CType(context.SerieValues("MinCtParam"), String)
        ' The CalibratorRepeats texts become the run comments when both fits pass but K1 or K2
        ' produced at most one repeat result.
        If (context.SerieValues.ContainsKey("CalibratorRepeatsMessageEng")) Then serieValue.CalibratorRepeatsMessageEng = CType(context.SerieValues("CalibratorRepeatsMessageEng"), String)
        If (context.SerieValues.ContainsKey("CalibratorRepeatsMessageRus")) Then serieValue.CalibratorRepeatsMessageRus = CType(context.SerieValues("CalibratorRepeatsMessageRus"), String)

        ' Source measurement set. The same repacking is repeated for the processed and filtered
        ' sets below, each into its own tree of new MeasureData, PointData and ChannelData
        ' objects. ExecuteCalculate rewrites Ct values on the filtered tree and computes every
        ' calibration point and score from it.
        Dim srcRunResults As New RunResultsData
        srcRunResults.RunValues.Green = New RunDataForChannel
        srcRunResults.RunValues.Yellow = New RunDataForChannel
        If (context.SourceMeasuredValues.RunValues.ContainsKey("Threashold")) Then
            If (TypeOf (context.SourceMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object)) Then
                Dim thresholdData As Dictionary(Of String, Object) = DirectCast(context.SourceMeasuredValues.RunValues("Threashold"), Dictionary(Of String, Object))
            End If
        End If

        ' K1 repeats. Each MeasureContext becomes one MeasureData at the same index, so result
        ' arrays line up with input order. Only the mix named Mix1 and its Green and Yellow
        ' channels are read; any other mix or channel in the context is dropped here. A key that
        ' is present with zero entries leaves K1 as Nothing, exactly like a missing key.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("K1")) Then
            If (Not context.SourceMeasuredValues.ReagentValues("K1") Is Nothing And context.SourceMeasuredValues.ReagentValues("K1").Count > 0) Then
                ' ReDim to Count - 1 makes exactly Count slots, which the counter i fills in
                ' enumeration order; three repeats occupy indexes 0, 1 and 2.
                ReDim srcRunResults.Reagents.K1(context.SourceMeasuredValues.ReagentValues("K1").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("K1")
                    ' This dictionary stays empty when the measure has no Mix1 point, and
                    ' MeasureData then leaves its Mix1 field Nothing. AddCalibrator and
                    ' CalculateEndResultBase read Mix1.Green and Mix1.Yellow directly, so every
                    ' calibrator and scored tube has to carry Mix1 with both channels.
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            ' Channel metadata comes from context.ChannelsInfo, not from the
                            ' measure. If that table has no entry, Info stays Nothing; FillCt,
                            ' FilterCt, CalculateKminus and CalculateBminus read Info.Name,
                            ' Info.IsVko and the bindings of every present channel, so
                            ' ChannelsInfo has to describe each channel that appears in the data.
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            ' Values must hold a Dictionary(Of String, Object). When the Ct key is
                            ' absent, Ct keeps its default 0, and IsCtDetermined counts 0 as a
                            ' determined value; an undetermined reading therefore has to arrive as
                            ' infinity or NaN for the calculation to treat it as missing.
                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            ' The fluorescence curve travels with the channel; the stored object
                            ' must already be a Double array for CType to accept it.
                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            ' PointData's constructor fills its Green field from this exact key.
                            ' Separately, FillCt finds the result slot through channel.Info.Name,
                            ' so the channel's metadata name must also be Green or Yellow.
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            ' Yellow is handled the same way as Green; a measure lacking either
                            ' channel still yields a PointData, but the field for the missing
                            ' channel stays Nothing.
                            mixDict.Add("Yellow", channel)
                        End If
                        ' MixName is set by hand because FillCt locates the per-tube result slot
                        ' through point.MixName, and the result model has a single Mix1 entry.
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    ' MeasureData keeps pointDict itself and picks its Mix1 entry; the counter
                    ' advances even when no Mix1 point was found, so every slot of the array is
                    ' filled.
                    srcRunResults.Reagents.K1(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' K2 repeats, repacked like K1. They form the second calibration level: AddCalibrator
        ' pairs them with C_K2Green and C_K2Yellow, so K1 and K2 together give each regression its
        ' spread of X values.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("K2")) Then
            If (Not (context.SourceMeasuredValues.ReagentValues("K2") Is Nothing) And context.SourceMeasuredValues.ReagentValues("K2").Count > 0) Then
                ReDim srcRunResults.Reagents.K2(context.SourceMeasuredValues.ReagentValues("K2").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("K2")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    ' K2 results later keep this index order, because AddCalibrator allocates one
                    ' result per measure in the same sequence.
                    srcRunResults.Reagents.K2(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' PC1 repeats. ExecuteCalculate scores each one with CalculatePC against PC1min and
        ' PC1max, and it reads the filtered PC1 array's Length without a Nothing check once
        ' scoring starts, so a scored run has to contain this group.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("PC1")) Then
            If (Not context.SourceMeasuredValues.ReagentValues("PC1") Is Nothing And context.SourceMeasuredValues.ReagentValues("PC1").Count > 0) Then
                ReDim srcRunResults.Reagents.PC1(context.SourceMeasuredValues.ReagentValues("PC1").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("PC1")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    srcRunResults.Reagents.PC1(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' PC2 repeats, laid out like PC1 and scored by CalculatePC against PC2min and PC2max; the
        ' same presence requirement holds.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("PC2")) Then
            If (Not (context.SourceMeasuredValues.ReagentValues("PC2") Is Nothing) And context.SourceMeasuredValues.ReagentValues("PC2").Count > 0) Then
                ReDim srcRunResults.Reagents.PC2(context.SourceMeasuredValues.ReagentValues("PC2").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("PC2")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    srcRunResults.Reagents.PC2(i) = New MeasureData(pointDict)
                    i = i + 1
                Next

            End If
        End If

        ' Bminus repeats, scored by CalculateBminus. Like PC1 and PC2, the filtered Bminus array
        ' is read without a Nothing check when scoring runs, so it has to be present in any run
        ' that has a determined Ct.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("Bminus")) Then
            If (Not (context.SourceMeasuredValues.ReagentValues("Bminus") Is Nothing) And context.SourceMeasuredValues.ReagentValues("Bminus").Count > 0) Then
                ReDim srcRunResults.Reagents.Bminus(context.SourceMeasuredValues.ReagentValues("Bminus").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("Bminus")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    srcRunResults.Reagents.Bminus(i) = New MeasureData(pointDict)
                    i = i + 1
                Next

            End If
        End If

        ' Kminus repeats are the one optional reagent group: ExecuteCalculate checks the filtered
        ' Kminus for Nothing before adding it to the Ct search and before scoring it.
        If (context.SourceMeasuredValues.ReagentValues.ContainsKey("Kminus")) Then
            If (Not (context.SourceMeasuredValues.ReagentValues("Kminus") Is Nothing) And context.SourceMeasuredValues.ReagentValues("Kminus").Count > 0) Then
                ReDim srcRunResults.Reagents.Kminus(context.SourceMeasuredValues.ReagentValues("Kminus").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.ReagentValues("Kminus")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    srcRunResults.Reagents.Kminus(i) = New MeasureData(pointDict)
                    i = i + 1
                Next

            End If
        End If

        ' Samples are always allocated, even with zero entries: ReDim to -1 yields an empty array
        ' rather than Nothing, so the sample loops in FilterCt and ExecuteCalculate run zero times
        ' instead of failing.
        ReDim srcRunResults.Samples(context.SourceMeasuredValues.Samples.Count - 1)
        ' j is declared once here and reset to 0 before the processed and filtered sample loops,
        ' which reuse it.
        Dim j As Integer = 0
        For Each measuredValue As CalculationLib.MeasureContext In context.SourceMeasuredValues.Samples
            Dim pointDict As New Dictionary(Of String, PointData)

            If (measuredValue.Points.ContainsKey("Mix1")) Then
                Dim mixDict As New Dictionary(Of String, ChannelData)
                If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                    Dim channel As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                            channel.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                        channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                        channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                    End If
                    mixDict.Add("Green", channel)

                End If
                If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                    Dim channel As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                            channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                        End If
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                        channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                        channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                    End If
                    mixDict.Add("Yellow", channel)
                End If
                Dim point As New PointData(mixDict)
                point.MixName = "Mix1"
                pointDict.Add("Mix1", point)
            End If
            ' SampleMeasureData wraps the same kind of mix dictionary as a reagent measure and
            ' adds the sample's own attributes.
            srcRunResults.Samples(j) = New SampleMeasureData(pointDict)

            srcRunResults.Samples(j).Age = measuredValue.Age
            srcRunResults.Samples(j).Sex = measuredValue.Sex

            ' Biomaterial text is matched to the enum by its exact name; any other value leaves
            ' the enum default NotDetermined, which CalculateSampleResult treats with the same
            ' coefficient and linear range as Plasma.
            If (measuredValue.Biomaterial = "NotDetermined") Then
                srcRunResults.Samples(j).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (measuredValue.Biomaterial = "Plasma_1") Then
                srcRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma_1
            ElseIf (measuredValue.Biomaterial = "Plasma_0_2") Then
                srcRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma_0_2
            ElseIf (measuredValue.Biomaterial = "Plasma") Then
                srcRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma
            End If

            j = j + 1
        Next

        ' Processed measurement set, built the same way from context.ProcessedMeasuredValues into
        ' separate objects, so Ct values that FilterCt rewrites on the filtered tree do not appear
        ' here.
        Dim processedRunResults As New RunResultsData
        processedRunResults.RunValues.Green = New RunDataForChannel
        processedRunResults.RunValues.Yellow = New RunDataForChannel
        If (context.ProcessedMeasuredValues.RunValues.ContainsKey("Threashold")) Then
            If (TypeOf (context.ProcessedMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object)) Then
                Dim thresholdData As Dictionary(Of String, Object) = DirectCast(context.ProcessedMeasuredValues.RunValues("Threashold"), Dictionary(Of String, Object))
            End If
        End If

        ' Processed K1, with the same per-index mapping and the same Mix1, Green and Yellow
        ' restriction as the source K1.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K1")) Then
            If (Not context.ProcessedMeasuredValues.ReagentValues("K1") Is Nothing And context.ProcessedMeasuredValues.ReagentValues("K1").Count > 0) Then
                ReDim processedRunResults.Reagents.K1(context.ProcessedMeasuredValues.ReagentValues("K1").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("K1")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    processedRunResults.Reagents.K1(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Processed K2; a present key with zero entries again leaves the array Nothing.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("K2")) Then
            If (Not (context.ProcessedMeasuredValues.ReagentValues("K2") Is Nothing) And context.ProcessedMeasuredValues.ReagentValues("K2").Count > 0) Then
                ReDim processedRunResults.Reagents.K2(context.ProcessedMeasuredValues.ReagentValues("K2").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("K2")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    processedRunResults.Reagents.K2(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Processed PC1, repacked identically.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("PC1")) Then
            If (Not context.ProcessedMeasuredValues.ReagentValues("PC1") Is Nothing And context.ProcessedMeasuredValues.ReagentValues("PC1").Count > 0) Then
                ReDim processedRunResults.Reagents.PC1(context.ProcessedMeasuredValues.ReagentValues("PC1").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("PC1")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    processedRunResults.Reagents.PC1(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Processed PC2, repacked identically.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("PC2")) Then
            If (Not context.ProcessedMeasuredValues.ReagentValues("PC2") Is Nothing And context.ProcessedMeasuredValues.ReagentValues("PC2").Count > 0) Then
                ReDim processedRunResults.Reagents.PC2(context.ProcessedMeasuredValues.ReagentValues("PC2").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("PC2")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    processedRunResults.Reagents.PC2(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Processed Bminus, repacked identically.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Bminus")) Then
            If (Not (context.ProcessedMeasuredValues.ReagentValues("Bminus") Is Nothing) And context.ProcessedMeasuredValues.ReagentValues("Bminus").Count > 0) Then
                ReDim processedRunResults.Reagents.Bminus(context.ProcessedMeasuredValues.ReagentValues("Bminus").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("Bminus")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    processedRunResults.Reagents.Bminus(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Processed Kminus, repacked identically.
        If (context.ProcessedMeasuredValues.ReagentValues.ContainsKey("Kminus")) Then
            If (Not (context.ProcessedMeasuredValues.ReagentValues("Kminus") Is Nothing) And context.ProcessedMeasuredValues.ReagentValues("Kminus").Count > 0) Then
                ReDim processedRunResults.Reagents.Kminus(context.ProcessedMeasuredValues.ReagentValues("Kminus").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.ReagentValues("Kminus")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    processedRunResults.Reagents.Kminus(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' j still holds the source sample count from the loop above, so it is reset before
        ' indexing the processed samples.
        ReDim processedRunResults.Samples(context.ProcessedMeasuredValues.Samples.Count - 1)
        j = 0
        For Each measuredValue As CalculationLib.MeasureContext In context.ProcessedMeasuredValues.Samples
            Dim pointDict As New Dictionary(Of String, PointData)

            If (measuredValue.Points.ContainsKey("Mix1")) Then
                Dim mixDict As New Dictionary(Of String, ChannelData)
                If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                    Dim channel As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                            channel.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                        channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                        channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                    End If
                    mixDict.Add("Green", channel)

                End If
                If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                    Dim channel As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                            channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                        End If
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                        channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                        channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                    End If
                    mixDict.Add("Yellow", channel)
                End If
                Dim point As New PointData(mixDict)
                point.MixName = "Mix1"
                pointDict.Add("Mix1", point)
            End If
            processedRunResults.Samples(j) = New SampleMeasureData(pointDict)

            processedRunResults.Samples(j).Age = measuredValue.Age
            processedRunResults.Samples(j).Sex = measuredValue.Sex

            If (measuredValue.Biomaterial = "NotDetermined") Then
                processedRunResults.Samples(j).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (measuredValue.Biomaterial = "Plasma_1") Then
                processedRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma_1
            ElseIf (measuredValue.Biomaterial = "Plasma_0_2") Then
                processedRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma_0_2
            ElseIf (measuredValue.Biomaterial = "Plasma") Then
                processedRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma
            End If

            j = j + 1
        Next

        ' Filtered measurement set. This is the tree ExecuteCalculate changes in place, where
        ' FilterCt may set Ct values to positive infinity, and from which every calibration point,
        ' control verdict and sample quantity is computed.
        Dim filteredRunResults As New RunResultsData
        filteredRunResults.RunValues.Green = New RunDataForChannel
        filteredRunResults.RunValues.Yellow = New RunDataForChannel
        If (context.FilteredMeasuredValues.RunValues.ContainsKey("Threashold")) Then
            If (TypeOf (context.FilteredMeasuredValues.RunValues("Threashold")) Is Dictionary(Of String, Object)) Then
                Dim thresholdData As Dictionary(Of String, Object) = DirectCast(context.FilteredMeasuredValues.RunValues("Threashold"), Dictionary(Of String, Object))
            End If
        End If

        ' Filtered K1 supplies the K1 calibration points; when it is Nothing the fits get no K1
        ' points and the result has no K1 entries.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("K1")) Then
            If (Not context.FilteredMeasuredValues.ReagentValues("K1") Is Nothing And context.FilteredMeasuredValues.ReagentValues("K1").Count > 0) Then
                ReDim filteredRunResults.Reagents.K1(context.FilteredMeasuredValues.ReagentValues("K1").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("K1")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    filteredRunResults.Reagents.K1(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Filtered K2 supplies the second calibration level for both channel fits.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("K2")) Then
            If (Not (context.FilteredMeasuredValues.ReagentValues("K2") Is Nothing) And context.FilteredMeasuredValues.ReagentValues("K2").Count > 0) Then
                ReDim filteredRunResults.Reagents.K2(context.FilteredMeasuredValues.ReagentValues("K2").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("K2")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    filteredRunResults.Reagents.K2(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Filtered PC1, scored by CalculatePC with the PC1 bounds.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("PC1")) Then
            If (Not context.FilteredMeasuredValues.ReagentValues("PC1") Is Nothing And context.FilteredMeasuredValues.ReagentValues("PC1").Count > 0) Then
                ReDim filteredRunResults.Reagents.PC1(context.FilteredMeasuredValues.ReagentValues("PC1").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("PC1")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    filteredRunResults.Reagents.PC1(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Filtered PC2, scored by CalculatePC with the PC2 bounds.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("PC2")) Then
            If (Not context.FilteredMeasuredValues.ReagentValues("PC2") Is Nothing And context.FilteredMeasuredValues.ReagentValues("PC2").Count > 0) Then
                ReDim filteredRunResults.Reagents.PC2(context.FilteredMeasuredValues.ReagentValues("PC2").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("PC2")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    filteredRunResults.Reagents.PC2(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Filtered Bminus, scored by CalculateBminus.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("Bminus")) Then
            If (Not (context.FilteredMeasuredValues.ReagentValues("Bminus") Is Nothing) And context.FilteredMeasuredValues.ReagentValues("Bminus").Count > 0) Then
                ReDim filteredRunResults.Reagents.Bminus(context.FilteredMeasuredValues.ReagentValues("Bminus").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("Bminus")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    filteredRunResults.Reagents.Bminus(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Filtered Kminus, scored by CalculateKminus only when this array exists.
        If (context.FilteredMeasuredValues.ReagentValues.ContainsKey("Kminus")) Then
            If (Not (context.FilteredMeasuredValues.ReagentValues("Kminus") Is Nothing) And context.FilteredMeasuredValues.ReagentValues("Kminus").Count > 0) Then
                ReDim filteredRunResults.Reagents.Kminus(context.FilteredMeasuredValues.ReagentValues("Kminus").Count - 1)
                Dim i As Integer = 0
                For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.ReagentValues("Kminus")
                    Dim pointDict As New Dictionary(Of String, PointData)

                    If (measuredValue.Points.ContainsKey("Mix1")) Then
                        Dim mixDict As New Dictionary(Of String, ChannelData)
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Green")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Green", channel)

                        End If
                        If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                            Dim channel As New ChannelData
                            If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                                If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                                    channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                                End If
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                                channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                            End If

                            If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                                channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                            End If
                            mixDict.Add("Yellow", channel)
                        End If
                        Dim point As New PointData(mixDict)
                        point.MixName = "Mix1"
                        pointDict.Add("Mix1", point)
                    End If
                    filteredRunResults.Reagents.Kminus(i) = New MeasureData(pointDict)
                    i = i + 1
                Next
            End If
        End If

        ' Filtered samples; each gets its result at the same index in CalculatorEndResult.Samples,
        ' and the SamplesResults list built further down keeps that order.
        ReDim filteredRunResults.Samples(context.FilteredMeasuredValues.Samples.Count - 1)
        j = 0
        For Each measuredValue As CalculationLib.MeasureContext In context.FilteredMeasuredValues.Samples
            Dim pointDict As New Dictionary(Of String, PointData)

            If (measuredValue.Points.ContainsKey("Mix1")) Then
                Dim mixDict As New Dictionary(Of String, ChannelData)
                If (measuredValue.Points("Mix1").Channels.ContainsKey("Green")) Then
                    Dim channel As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Green")) Then
                            channel.Info = context.ChannelsInfo("Mix1")("Green")
                        End If
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                        channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("Ct"), Double)
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                        channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Green").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                    End If
                    mixDict.Add("Green", channel)

                End If
                If (measuredValue.Points("Mix1").Channels.ContainsKey("Yellow")) Then
                    Dim channel As New ChannelData
                    If (context.ChannelsInfo.ContainsKey("Mix1")) Then
                        If (context.ChannelsInfo("Mix1").ContainsKey("Yellow")) Then
                            channel.Info = context.ChannelsInfo("Mix1")("Yellow")
                        End If
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("Ct")) Then
                        channel.Ct = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("Ct"), Double)
                    End If

                    If (CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object)).ContainsKey("FluorescenceValues")) Then
                        channel.FluorescenceValues = CType(CType(measuredValue.Points("Mix1").Channels("Yellow").Values, Dictionary(Of String, Object))("FluorescenceValues"), Double())
                    End If
                    mixDict.Add("Yellow", channel)
                End If
                Dim point As New PointData(mixDict)
                point.MixName = "Mix1"
                pointDict.Add("Mix1", point)
            End If
            filteredRunResults.Samples(j) = New SampleMeasureData(pointDict)

            filteredRunResults.Samples(j).Age = measuredValue.Age
            filteredRunResults.Samples(j).Sex = measuredValue.Sex

            If (measuredValue.Biomaterial = "NotDetermined") Then
                filteredRunResults.Samples(j).Biomaterial = E_Biomaterials.NotDetermined
            ElseIf (measuredValue.Biomaterial = "Plasma_1") Then
                filteredRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma_1
            ElseIf (measuredValue.Biomaterial = "Plasma_0_2") Then
                filteredRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma_0_2
            ElseIf (measuredValue.Biomaterial = "Plasma") Then
                filteredRunResults.Samples(j).Biomaterial = E_Biomaterials.Plasma
            End If


            j = j + 1
        Next

        ' All scoring happens in this call. Of the three trees, the filtered one may come back
        ' with Ct values rewritten by FilterCt.
        Dim calculationResult As EndResultsData = ExecuteCalculate(serieValue, srcRunResults, processedRunResults, filteredRunResults)

        ' Translation stage: copies the internal EndResultsData into CalculationLib types, key by
        ' key.
        Dim resultContext As New CalculationLib.ResultContext()

        ' RunStatus and the two run comments hold whatever ExecuteCalculate wrote last; for
        ' example, a calibrator-repeat message written after a calibrator-failure message replaces
        ' it.
        resultContext.RunStatus = calculationResult.RunStatus
        resultContext.ErrorMessage1 = calculationResult.RunComment1
        resultContext.ErrorMessage2 = calculationResult.RunComment2

        ' A reagent list is added only for a group that has results. The array is Nothing both
        ' when the group had no data and after ExecuteCalculate's early return for a run without
        ' any determined Ct; in that case the context receives no reagent keys at all.
        If Not (calculationResult.Reagents.K1 Is Nothing) Then
            Dim endResults As New List(Of EndResult)
            resultContext.ReagentResults.Add("K1", endResults)
            If Not (calculationResult.Reagents.K1 Is Nothing) Then
                ' One EndResult per repeat, in the same order as the input measures.
                For Each element As EndResultData In calculationResult.Reagents.K1
                    Dim resultItem As New EndResult
                    endResults.Add(resultItem)
                    ' ResME and ResCopies are DigitalTestResult objects that carry the value, any
                    ' prefix, the error flag and both messages set during scoring; for calibrators
                    ' the values stay NaN.
                    If Not (element.ResME Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResME")) Then
                            resultItem.TestResults("ResME") = element.ResME
                        Else
                            ' The ContainsKey test lets this work whether or not a new EndResult
                            ' already holds the key, since Dictionary.Add on an existing key would
                            ' throw ArgumentException.
                            resultItem.TestResults.Add("ResME", element.ResME)
                        End If
                    End If
                    If Not (element.ResCopies Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                            resultItem.TestResults("ResCopies") = element.ResCopies
                        Else
                            resultItem.TestResults.Add("ResCopies", element.ResCopies)
                        End If
                    End If
                    ' cDNA_HCV is the rounded yellow concentration and cDNA_IC the rounded green
                    ' one, both written in CalculateEndResultBase; they are NaN for calibrators
                    ' and for any tube scored while a fit had failed.
                    If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                        resultItem.AdditionalResults("cDNA_HCV") = element.AdditionalResults.cDNA_HCV
                    Else
                        resultItem.AdditionalResults.Add("cDNA_HCV", element.AdditionalResults.cDNA_HCV)
                    End If
                    If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                        resultItem.AdditionalResults("cDNA_IC") = element.AdditionalResults.cDNA_IC
                    Else
                        resultItem.AdditionalResults.Add("cDNA_IC", element.AdditionalResults.cDNA_IC)
                    End If

                    ' Per-tube Ct values are reported under Mix1 Green and Yellow. They come from
                    ' FillCt, so they show the filtered data, including any Ct that FilterCt
                    ' replaced with infinity.
                    Dim mixResults As New CalculationLib.AdditionalResultForMix
                    resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                    Dim channelResults As New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Green", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If
                    ' A new channel result object is created for Yellow, so the Green and Yellow
                    ' entries never share a Results dictionary.
                    channelResults = New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Yellow", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If

                Next
            End If
        End If

        ' K2 results, translated exactly like K1.
        If Not (calculationResult.Reagents.K2 Is Nothing) Then
            Dim endResults As New List(Of EndResult)
            resultContext.ReagentResults.Add("K2", endResults)
            If Not (calculationResult.Reagents.K2 Is Nothing) Then
                For Each element As EndResultData In calculationResult.Reagents.K2
                    Dim resultItem As New EndResult
                    endResults.Add(resultItem)
                    If Not (element.ResME Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResME")) Then
                            resultItem.TestResults("ResME") = element.ResME
                        Else
                            resultItem.TestResults.Add("ResME", element.ResME)
                        End If
                    End If
                    If Not (element.ResCopies Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                            resultItem.TestResults("ResCopies") = element.ResCopies
                        Else
                            resultItem.TestResults.Add("ResCopies", element.ResCopies)
                        End If
                    End If
                    If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                        resultItem.AdditionalResults("cDNA_HCV") = element.AdditionalResults.cDNA_HCV
                    Else
                        resultItem.AdditionalResults.Add("cDNA_HCV", element.AdditionalResults.cDNA_HCV)
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                        resultItem.AdditionalResults("cDNA_IC") = element.AdditionalResults.cDNA_IC
                    Else
                        resultItem.AdditionalResults.Add("cDNA_IC", element.AdditionalResults.cDNA_IC)
                    End If

                    Dim mixResults As New CalculationLib.AdditionalResultForMix
                    resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                    Dim channelResults As New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Green", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If

                    channelResults = New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Yellow", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If

                Next
            End If
        End If

        ' PC1 results; their error flag and message come from CalculatePC's range check or from
        ' CalculateEndResult's VKO reorder check.
        If Not (calculationResult.Reagents.PC1 Is Nothing) Then
            Dim endResults As New List(Of EndResult)
            resultContext.ReagentResults.Add("PC1", endResults)
            If Not (calculationResult.Reagents.PC1 Is Nothing) Then
                For Each element As EndResultData In calculationResult.Reagents.PC1
                    Dim resultItem As New EndResult
                    endResults.Add(resultItem)
                    If Not (element.ResME Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResME")) Then
                            resultItem.TestResults("ResME") = element.ResME
                        Else
                            resultItem.TestResults.Add("ResME", element.ResME)
                        End If
                    End If
                    If Not (element.ResCopies Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                            resultItem.TestResults("ResCopies") = element.ResCopies
                        Else
                            resultItem.TestResults.Add("ResCopies", element.ResCopies)
                        End If
                    End If
                    If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                        resultItem.AdditionalResults("cDNA_HCV") = element.AdditionalResults.cDNA_HCV
                    Else
                        resultItem.AdditionalResults.Add("cDNA_HCV", element.AdditionalResults.cDNA_HCV)
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                        resultItem.AdditionalResults("cDNA_IC") = element.AdditionalResults.cDNA_IC
                    Else
                        resultItem.AdditionalResults.Add("cDNA_IC", element.AdditionalResults.cDNA_IC)
                    End If

                    Dim mixResults As New CalculationLib.AdditionalResultForMix
                    resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                    Dim channelResults As New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Green", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If

                    channelResults = New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Yellow", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If

                Next
            End If
        End If

        ' PC2 results, translated like PC1.
        If Not (calculationResult.Reagents.PC2 Is Nothing) Then
            Dim endResults As New List(Of EndResult)
            resultContext.ReagentResults.Add("PC2", endResults)
            If Not (calculationResult.Reagents.PC2 Is Nothing) Then
                For Each element As EndResultData In calculationResult.Reagents.PC2
                    Dim resultItem As New EndResult
                    endResults.Add(resultItem)
                    If Not (element.ResME Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResME")) Then
                            resultItem.TestResults("ResME") = element.ResME
                        Else
                            resultItem.TestResults.Add("ResME", element.ResME)
                        End If
                    End If
                    If Not (element.ResCopies Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                            resultItem.TestResults("ResCopies") = element.ResCopies
                        Else
                            resultItem.TestResults.Add("ResCopies", element.ResCopies)
                        End If
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                        resultItem.AdditionalResults("cDNA_HCV") = element.AdditionalResults.cDNA_HCV
                    Else
                        resultItem.AdditionalResults.Add("cDNA_HCV", element.AdditionalResults.cDNA_HCV)
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                        resultItem.AdditionalResults("cDNA_IC") = element.AdditionalResults.cDNA_IC
                    Else
                        resultItem.AdditionalResults.Add("cDNA_IC", element.AdditionalResults.cDNA_IC)
                    End If

                    Dim mixResults As New CalculationLib.AdditionalResultForMix
                    resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                    Dim channelResults As New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Green", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If

                    channelResults = New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Yellow", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If

                Next
            End If
        End If

        ' Bminus results; only a contamination verdict carries the error flag, while a VKO-only
        ' verdict carries its comment without it.
        If Not (calculationResult.Reagents.Bminus Is Nothing) Then
            Dim endResults As New List(Of EndResult)
            resultContext.ReagentResults.Add("Bminus", endResults)
            If Not (calculationResult.Reagents.Bminus Is Nothing) Then
                For Each element As EndResultData In calculationResult.Reagents.Bminus
                    Dim resultItem As New EndResult
                    endResults.Add(resultItem)
                    If Not (element.ResME Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResME")) Then
                            resultItem.TestResults("ResME") = element.ResME
                        Else
                            resultItem.TestResults.Add("ResME", element.ResME)
                        End If
                    End If
                    If Not (element.ResCopies Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                            resultItem.TestResults("ResCopies") = element.ResCopies
                        Else
                            resultItem.TestResults.Add("ResCopies", element.ResCopies)
                        End If
                    End If
                    If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                        resultItem.AdditionalResults("cDNA_HCV") = element.AdditionalResults.cDNA_HCV
                    Else
                        resultItem.AdditionalResults.Add("cDNA_HCV", element.AdditionalResults.cDNA_HCV)
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                        resultItem.AdditionalResults("cDNA_IC") = element.AdditionalResults.cDNA_IC
                    Else
                        resultItem.AdditionalResults.Add("cDNA_IC", element.AdditionalResults.cDNA_IC)
                    End If

                    Dim mixResults As New CalculationLib.AdditionalResultForMix
                    resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                    Dim channelResults As New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Green", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If

                    channelResults = New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Yellow", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If

                Next
            End If
        End If

        ' Kminus results exist only when the filtered Kminus array existed, because
        ' ExecuteCalculate allocates them inside its Nothing check.
        If Not (calculationResult.Reagents.Kminus Is Nothing) Then
            Dim endResults As New List(Of EndResult)
            resultContext.ReagentResults.Add("Kminus", endResults)

            If Not (calculationResult.Reagents.Kminus Is Nothing) Then
                For Each element As EndResultData In calculationResult.Reagents.Kminus
                    Dim resultItem As New EndResult
                    endResults.Add(resultItem)
                    If Not (element.ResME Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResME")) Then
                            resultItem.TestResults("ResME") = element.ResME
                        Else
                            resultItem.TestResults.Add("ResME", element.ResME)
                        End If
                    End If
                    If Not (element.ResCopies Is Nothing) Then
                        If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                            resultItem.TestResults("ResCopies") = element.ResCopies
                        Else
                            resultItem.TestResults.Add("ResCopies", element.ResCopies)
                        End If
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                        resultItem.AdditionalResults("cDNA_HCV") = element.AdditionalResults.cDNA_HCV
                    Else
                        resultItem.AdditionalResults.Add("cDNA_HCV", element.AdditionalResults.cDNA_HCV)
                    End If

                    If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                        resultItem.AdditionalResults("cDNA_IC") = element.AdditionalResults.cDNA_IC
                    Else
                        resultItem.AdditionalResults.Add("cDNA_IC", element.AdditionalResults.cDNA_IC)
                    End If

                    Dim mixResults As New CalculationLib.AdditionalResultForMix
                    resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                    Dim channelResults As New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Green", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                    End If

                    channelResults = New CalculationLib.AdditionalResultForChannel
                    mixResults.ChannelResults.Add("Yellow", channelResults)
                    If (channelResults.Results.ContainsKey("Ct")) Then
                        channelResults.Results("Ct") = element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                    Else
                        channelResults.Results.Add("Ct", element.AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                    End If

                Next
            End If
        End If

        ' Добавление результатов для ОКП
        If Not (calculationResult.Samples Is Nothing) Then
            ' Samples are added as a flat list in index order. calculationResult.Samples is
            ' Nothing only after the early no-Ct return, and SamplesResults then stays as the
            ' ResultContext constructor left it.
            For index As Integer = 0 To calculationResult.Samples.Length - 1
                Dim resultItem As New EndResult
                resultContext.SamplesResults.Add(resultItem)
                ' A sample's ResME and ResCopies may carry a greater-than or less-than prefix, set
                ' by CalculateSampleResult when L fell outside the linear range.
                If Not (calculationResult.Samples(index).ResME Is Nothing) Then
                    If (resultItem.TestResults.ContainsKey("ResME")) Then
                        resultItem.TestResults("ResME") = calculationResult.Samples(index).ResME
                    Else
                        resultItem.TestResults.Add("ResME", calculationResult.Samples(index).ResME)
                    End If
                End If
                If Not (calculationResult.Samples(index).ResCopies Is Nothing) Then
                    If (resultItem.TestResults.ContainsKey("ResCopies")) Then
                        resultItem.TestResults("ResCopies") = calculationResult.Samples(index).ResCopies
                    Else
                        resultItem.TestResults.Add("ResCopies", calculationResult.Samples(index).ResCopies)
                    End If
                End If
                ' For a sample with both fits passing, cDNA values are finite; with a failed fit
                ' they are NaN and no quantity was computed.
                If (resultItem.AdditionalResults.ContainsKey("cDNA_HCV")) Then
                    resultItem.AdditionalResults("cDNA_HCV") = calculationResult.Samples(index).AdditionalResults.cDNA_HCV
                Else
                    resultItem.AdditionalResults.Add("cDNA_HCV", calculationResult.Samples(index).AdditionalResults.cDNA_HCV)
                End If

                If (resultItem.AdditionalResults.ContainsKey("cDNA_IC")) Then
                    resultItem.AdditionalResults("cDNA_IC") = calculationResult.Samples(index).AdditionalResults.cDNA_IC
                Else
                    resultItem.AdditionalResults.Add("cDNA_IC", calculationResult.Samples(index).AdditionalResults.cDNA_IC)
                End If

                Dim mixResults As New CalculationLib.AdditionalResultForMix
                resultItem.AdditionalMixResults.Add("Mix1", mixResults)

                Dim channelResults As New CalculationLib.AdditionalResultForChannel
                mixResults.ChannelResults.Add("Green", channelResults)
                If (channelResults.Results.ContainsKey("Ct")) Then
                    channelResults.Results("Ct") = calculationResult.Samples(index).AdditionalResults.Mixes.Mix1.Channels.Green.Ct
                Else
                    channelResults.Results.Add("Ct", calculationResult.Samples(index).AdditionalResults.Mixes.Mix1.Channels.Green.Ct)
                End If

                channelResults = New CalculationLib.AdditionalResultForChannel
                mixResults.ChannelResults.Add("Yellow", channelResults)
                If (channelResults.Results.ContainsKey("Ct")) Then
                    channelResults.Results("Ct") = calculationResult.Samples(index).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct
                Else
                    channelResults.Results.Add("Ct", calculationResult.Samples(index).AdditionalResults.Mixes.Mix1.Channels.Yellow.Ct)
                End If
            Next
        End If

        '' Добавление результатов для серии
        Dim dataResultContext As New CalculationLib.AdditionalResultForMix
        ' Run-level figures per channel come from GetRegressionParams: CorrCoeff is the absolute
        ' correlation to four places, K and B are slope and intercept to three, and Efficiency is
        ' 10^(-1/K) - 1 to three. After the early no-Ct return they are all 0, the field defaults.
        resultContext.AdditionalMixResults.Add("Mix1", dataResultContext)

        Dim dataChannelResultContext As New CalculationLib.AdditionalResultForChannel
        dataResultContext.ChannelResults.Add("Green", dataChannelResultContext)
        If (dataChannelResultContext.Results.ContainsKey("CorrCoeff")) Then
            dataChannelResultContext.Results("CorrCoeff") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.CorrCoeff
        Else
            dataChannelResultContext.Results.Add("CorrCoeff", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.CorrCoeff)
        End If

        If (dataChannelResultContext.Results.ContainsKey("B")) Then
            dataChannelResultContext.Results("B") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.B
        Else
            dataChannelResultContext.Results.Add("B", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.B)
        End If

        If (dataChannelResultContext.Results.ContainsKey("K")) Then
            dataChannelResultContext.Results("K") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.K
        Else
            dataChannelResultContext.Results.Add("K", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.K)
        End If
        If (dataChannelResultContext.Results.ContainsKey("Efficiency")) Then
            dataChannelResultContext.Results("Efficiency") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.Efficiency
        Else
            dataChannelResultContext.Results.Add("Efficiency", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Green.Efficiency)
        End If

        ' The yellow figures are taken from the yellow regression in the same four fields.
        dataChannelResultContext = New CalculationLib.AdditionalResultForChannel
        dataResultContext.ChannelResults.Add("Yellow", dataChannelResultContext)
        If (dataChannelResultContext.Results.ContainsKey("CorrCoeff")) Then
            dataChannelResultContext.Results("CorrCoeff") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.CorrCoeff
        Else
            dataChannelResultContext.Results.Add("CorrCoeff", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.CorrCoeff)
        End If

        If (dataChannelResultContext.Results.ContainsKey("B")) Then
            dataChannelResultContext.Results("B") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.B
        Else
            dataChannelResultContext.Results.Add("B", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.B)
        End If

        If (dataChannelResultContext.Results.ContainsKey("K")) Then
            dataChannelResultContext.Results("K") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.K
        Else
            dataChannelResultContext.Results.Add("K", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.K)
        End If
        If (dataChannelResultContext.Results.ContainsKey("Efficiency")) Then
            dataChannelResultContext.Results("Efficiency") = calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.Efficiency
        Else
            dataChannelResultContext.Results.Add("Efficiency", calculationResult.AdditionalResults.Mixes.Mix1.Channels.Yellow.Efficiency)
        End If

        '' Добавление графиков
        resultContext.Graphs.Add("GreenCalibration", New GraphContext())
        ' The calibration line holds the unrounded slope and intercept; the points hold one (log10
        ' concentration, Ct) pair per calibrator repeat, including repeats whose Ct was
        ' undetermined.
        resultContext.Graphs("GreenCalibration").Components.Add("CalibrationLine", calculationResult.Graphs.GreenCalibration.CalibrationLine)
        resultContext.Graphs("GreenCalibration").Components.Add("CalibrationPoints", calculationResult.Graphs.GreenCalibration.CalibrationPoints)

        ' Both graphs are added on every call, even after the early no-Ct return, when they hold
        ' the line object as constructed and no points.
        resultContext.Graphs.Add("YellowCalibration", New GraphContext())
        resultContext.Graphs("YellowCalibration").Components.Add("CalibrationLine", calculationResult.Graphs.YellowCalibration.CalibrationLine)
        resultContext.Graphs("YellowCalibration").Components.Add("CalibrationPoints", calculationResult.Graphs.YellowCalibration.CalibrationPoints)

        Return resultContext

    End Function

#Region "Вычисление"
    ''' <summary>
    ''' Scoring core. Its phases run in a fixed order because each feeds the next: Ct filter, search
    ''' for any determined Ct, calibration points, fit checks, repeat-count check, then per-tube
    ''' scoring. It reads FilteredRunResults and the series parameters. The returned object always
    ''' has RunStatus set; per-tube arrays are Nothing after the early return.
    ''' </summary>
    Public Function ExecuteCalculate(ByVal SerieValues As SerieData, ByVal SrcRunResults As RunResultsData, ByVal ProcessedRunResults As RunResultsData, ByVal FilteredRunResults As RunResultsData) As EndResultsData

        ' Filtering comes first so that Ct values pushed to infinity count as undetermined in
        ' every later step, from the presence search through the calibration points.
        FilterCt(FilteredRunResults, SerieValues)

        Dim CalculatorEndResult As New EndResultsData
        ' RunStatus starts as NoErrors; every later failure overwrites it with Error and replaces
        ' both run comments, so the last failing step decides the message.
        CalculatorEndResult.RunStatus = E_RunStatus.NoErrors
        ' проверяем наличие значений Сt ни на одной из молекул
        Dim CtExists As Boolean = False
        ' The flag accumulates across all groups; CheckCtForNotNull returns False for a Nothing
        ' array, so a missing reagent group simply adds nothing.
        CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Reagents.K1)
        CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Reagents.K2)
        CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Reagents.Bminus)
        CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Reagents.PC1)
        CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Reagents.PC2)
        If (Not FilteredRunResults.Reagents.Kminus Is Nothing) Then
            CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Reagents.Kminus)
        End If
        Dim i, j As Integer
        ' The sample scan stops as soon as any determined Ct has been found; with none among the
        ' reagents, it stops at the first sample that has one.
        For i = 0 To FilteredRunResults.Samples.Length - 1
            If (CtExists) Then
                Exit For
            End If

            CtExists = CtExists Or CheckCtForNotNull(FilteredRunResults.Samples(i))
        Next i
        ' With no determined Ct anywhere, the run is an error and the method returns before any
        ' regression or per-tube work, leaving every result array Nothing.
        If Not CtExists Then
            ' если в серии нет значений Сt ни на одной из молекул
            CalculatorEndResult.RunStatus = E_RunStatus.Error
            CalculatorEndResult.RunComment1 = SerieValues.NoDataErrorMessageEng
            CalculatorEndResult.RunComment2 = SerieValues.NoDataErrorMessageRus
            Return CalculatorEndResult

        Else
            ' One regression per channel. Each collects (log10 concentration, Ct) pairs from every
            ' K1 and K2 repeat and later supplies slope, intercept and correlation coefficient.
            Dim greenLR As New NumericalMethods.Approximation.LinearRegression
            Dim yellowLR As New NumericalMethods.Approximation.LinearRegression
            ' Shared failure flag: AddCalibrator sets it when any calibrator repeat has an
            ' undetermined Ct on either channel, and nothing clears it afterwards.
            Dim K_Failure As Boolean = False
            ' цикл по калибраторам, добавление вычисленного значения С_Эт. и времени прохождения сигнала двойной толщины порогового в матричное уравнение
            AddCalibrator(FilteredRunResults.Reagents.K1, SerieValues.C_K1Green, SerieValues.C_K1Yellow, CalculatorEndResult.Reagents.K1, greenLR, yellowLR, CalculatorEndResult, K_Failure, SerieValues)
            ' K2 runs after K1 with the same flag, so a failure found in K1 already gives every K2
            ' repeat the calibrator-failure message.
            AddCalibrator(FilteredRunResults.Reagents.K2, SerieValues.C_K2Green, SerieValues.C_K2Yellow, CalculatorEndResult.Reagents.K2, greenLR, yellowLR, CalculatorEndResult, K_Failure, SerieValues)
            ' An undetermined calibrator Ct makes the run an error, but the fit figures and graph
            ' lines are still computed below.
            If (K_Failure) Then
                CalculatorEndResult.RunStatus = E_RunStatus.Error
                CalculatorEndResult.RunComment1 = SerieValues.CalibratorsFailureMessageEng
                CalculatorEndResult.RunComment2 = SerieValues.CalibratorsFailureMessageRus
            End If

            ' получение параметров регрессии
            Dim IsRegressionsRight As Boolean = GetRegressionParams(K_Failure, greenLR, SerieValues, CalculatorEndResult, CalculatorEndResult.Graphs.GreenCalibration.CalibrationLine, CalculatorEndResult.AdditionalResults.Mixes.Mix1.Channels.Green)
            ' And, not AndAlso: the yellow call must always run because it fills the yellow
            ' calibration line and run figures even when the green fit has already failed.
            IsRegressionsRight = IsRegressionsRight And GetRegressionParams(K_Failure, yellowLR, SerieValues, CalculatorEndResult, CalculatorEndResult.Graphs.YellowCalibration.CalibrationLine, CalculatorEndResult.AdditionalResults.Mixes.Mix1.Channels.Yellow)
            Dim RepeatMissing As Boolean
            ' RepeatMissing is True when the combined flag is True and K1 or K2 has one result
            ' or fewer. Evaluating Length then needs both calibrator result arrays to exist.
            ' OrElse skips the Length checks when the flag is False.
            If Not IsRegressionsRight OrElse (CalculatorEndResult.Reagents.K1.Length > 1 AndAlso CalculatorEndResult.Reagents.K2.Length > 1) Then
                RepeatMissing = False
            Else
                RepeatMissing = True
            End If
            ' This message replaces any earlier run comment; it can only be reached when both fits
            ' passed.
            If (RepeatMissing) Then
                CalculatorEndResult.RunStatus = E_RunStatus.Error
                CalculatorEndResult.RunComment1 = SerieValues.CalibratorRepeatsMessageEng
                CalculatorEndResult.RunComment2 = SerieValues.CalibratorRepeatsMessageRus
            End If
            ' Per-tube scoring from here on receives IsRegressionsRight; when it is False each
            ' tube keeps NaN values and no per-tube verdict, and the run-level error explains why.
            If Not (FilteredRunResults.Reagents.Kminus Is Nothing) Then
                ReDim CalculatorEndResult.Reagents.Kminus(FilteredRunResults.Reagents.Kminus.Length - 1)
                For j = 0 To FilteredRunResults.Reagents.Kminus.Length - 1
                    CalculatorEndResult.Reagents.Kminus(j) = CalculateKminus(FilteredRunResults.Reagents.Kminus(j), greenLR, yellowLR, IsRegressionsRight, SerieValues)
                Next
            End If

            ' Unlike Kminus, the Bminus, PC1 and PC2 arrays are read here without a Nothing check,
            ' so a run that reaches this point has to contain all three groups.
            ReDim CalculatorEndResult.Reagents.Bminus(FilteredRunResults.Reagents.Bminus.Length - 1)
            ' цикл по отрицательным контролям В-
            For j = 0 To FilteredRunResults.Reagents.Bminus.Length - 1
                CalculatorEndResult.Reagents.Bminus(j) = CalculateBminus(FilteredRunResults.Reagents.Bminus(j), greenLR, yellowLR, IsRegressionsRight, SerieValues)
            Next

            ReDim CalculatorEndResult.Reagents.PC1(FilteredRunResults.Reagents.PC1.Length - 1)
            ' цикл по положительным контролям ПК1
            For j = 0 To FilteredRunResults.Reagents.PC1.Length - 1
                ' PC1 and PC2 share CalculatePC and differ only in the bounds passed.
                CalculatorEndResult.Reagents.PC1(j) = CalculatePC(FilteredRunResults.Reagents.PC1(j), greenLR, yellowLR, IsRegressionsRight, SerieValues, SerieValues.PC1min, SerieValues.PC1max)
            Next

            ReDim CalculatorEndResult.Reagents.PC2(FilteredRunResults.Reagents.PC2.Length - 1)
            ' цикл по положительным контролям ПК2
            For j = 0 To FilteredRunResults.Reagents.PC2.Length - 1
                CalculatorEndResult.Reagents.PC2(j) = CalculatePC(FilteredRunResults.Reagents.PC2(j), greenLR, yellowLR, IsRegressionsRight, SerieValues, SerieValues.PC2min, SerieValues.PC2max)
            Next

            ' Each sample result lands at the same index as its measure.
            ReDim CalculatorEndResult.Samples(FilteredRunResults.Samples.Length - 1)
            ' цикл по образцам
            For i = 0 To FilteredRunResults.Samples.Length - 1
                CalculatorEndResult.Samples(i) = CalculateSampleResult(FilteredRunResults.Samples(i), greenLR, yellowLR, IsRegressionsRight, SerieValues)
            Next

            Return CalculatorEndResult

        End If

    End Function

    ''' <summary>
    ''' Shared first step for every scored tube. It copies the tube's Ct values into the result,
    ''' marks quantities and concentrations NaN, and, when both fits passed, converts the Mix1 green
    ''' and yellow Ct into concentrations through CalculateC. The concentrations also return through
    ''' the ByRef C_Green and C_Yellow so callers can compare and divide them unrounded; when a fit
    ''' failed those arguments are left as the caller passed them.
    ''' </summary>
    Public Function CalculateEndResultBase(ByVal measureData As MeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData, ByRef C_Green As Double, ByRef C_Yellow As Double) As EndResultData
        Dim CalculatorEndResult As New EndResultData

        ' These three fills touch separate fields (per-channel Ct, ResME and ResCopies values,
        ' cDNA values), so their order does not change the outcome.
        FillCt(measureData, CalculatorEndResult)

        FillResultsWithEmptyValues(CalculatorEndResult)

        FillAdditionalResultsWithEmptyValues(CalculatorEndResult)

        ' NaN in ResME and ResCopies stands for not determined and stays unless a caller writes a
        ' quantity.
        If isRegressionsRight Then
            C_Green = 0 ' КОЛИЧЕСТВО ЗЕЛЕНОЙ МОЛЕКУЛЫ В ТОЧКЕ
            C_Yellow = 0 ' КОЛИЧЕСТВО ЖЁЛТОЙ МОЛЕКУЛЫ В ТОЧКЕ

            ' Reads Mix1.Green and Mix1.Yellow directly, so the tube must have both channels under
            ' Mix1.
            C_Green = CalculateC(measureData.Mix1.Green.Ct, greenLR)

            C_Yellow = CalculateC(measureData.Mix1.Yellow.Ct, yellowLR)

            ' итоговое округление результатов 
            CalculatorEndResult.AdditionalResults.cDNA_IC = Math.Round(C_Green)

            ' Green feeds cDNA_IC and yellow feeds cDNA_HCV. Math.Round uses banker's rounding by
            ' default, so 2.5 becomes 2 and 3.5 becomes 4; the ByRef concentrations keep their
            ' unrounded values for the callers.
            CalculatorEndResult.AdditionalResults.cDNA_HCV = Math.Round(C_Yellow)

        End If

        Return CalculatorEndResult

    End Function

    ''' <summary>
    ''' Вычисление для K-
    ''' </summary>
    ''' <param name="measureData">Результаты измерений K-</param>
    ''' <param name="greenLR">Параметры линейной регресии для зеленого канала</param>
    ''' <param name="yellowLR">Параметры линейной регресси для желтого канала</param>
    ''' <param name="isRegressionsRight">Прошла ли линейная регрессия проверку на корректность</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateKminus(ByVal measureData As MeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData) As EndResultData

        ' Scores a Kminus tube. Every channel with a determined Ct is a hit: a VKO channel sets
        ' vkoDetected, any other channel with a non-empty ChannelBinding1 sets positivesDetected,
        ' and a channel with neither is ignored. Positive hits make the tube an error with the
        ' contamination message and the list of hit channels; VKO hits alone keep it error-free
        ' with the control-OK message plus the list; no hits give the plain control-OK message.
        Dim C_Green As Double
        Dim C_Yellow As Double

        ' The Kminus verdict depends on whether each Ct is determined, not on the concentrations
        ' returned here.
        Dim CalculatorEndResult As EndResultData = CalculateEndResultBase(measureData, greenLR, yellowLR, isRegressionsRight, serieValues, C_Green, C_Yellow)

        If isRegressionsRight Then

            Dim positivesDetected As Boolean = False

            Dim vkoDetected As Boolean = False

            Dim detectedContamination As Boolean = False
            ' Both builders start with "(" so AppendChannelBinding can tell the first entry from
            ' later ones by Length > 1. The first list takes ChannelBinding1 and the second
            ' ChannelBinding2 of the same channel, so both lists name the same channels in the
            ' same order.
            Dim failureChannelBindingsText As New StringBuilder("(")
            Dim failureChannelBindingsTextRus As New StringBuilder("(")
            ' Walks every mix and channel present in the tube, so a hit in any of them counts.
            For Each point As PointData In measureData.All.Values
                If Not (point Is Nothing) Then
                    For Each channel As ChannelData In point.All.Values
                        If Not (channel Is Nothing) Then
                            ' Reset per channel so one channel's hit does not cause the next
                            ' channel to be listed.
                            detectedContamination = False
                            If (IsCtDetermined(channel.Ct)) Then
                                If (channel.Info.IsVko) Then
                                    ' отработал контрольный образец в К-
                                    detectedContamination = True
                                    vkoDetected = True
                                ElseIf Not String.IsNullOrEmpty(channel.Info.ChannelBinding1) Then
                                    ' отработал положительный контрольный образец в К-
                                    detectedContamination = True
                                    positivesDetected = True
                                End If
                            End If
                            ' Every hit channel, VKO or not, is listed with the FailurePos suffix.
                            If (detectedContamination) Then
                                AppendChannelBinding(failureChannelBindingsText, channel.Info.ChannelBinding1, serieValues.FailurePos)
                                AppendChannelBinding(failureChannelBindingsTextRus, channel.Info.ChannelBinding2, serieValues.FailurePos)
                            End If
                        End If
                    Next
                End If
            Next

            ' Positive hits take priority over VKO hits when both occur in the same tube.
            If positivesDetected Then
                SetResultErrorAndMessage(CalculatorEndResult, True, String.Format("{0} ({1})", serieValues.ContaminationMessageEng, failureChannelBindingsText.ToString()), String.Format("{0} ({1})", serieValues.ContaminationMessageRus, failureChannelBindingsTextRus.ToString()))
            ElseIf vkoDetected Then
                SetResultErrorAndMessage(CalculatorEndResult, False, String.Format("{0} ({1})", serieValues.ControlOKMessageEng, failureChannelBindingsText.ToString()), String.Format("{0} ({1})", serieValues.ControlOKMessageRus, failureChannelBindingsTextRus.ToString()))
            Else
                SetResultErrorAndMessage(CalculatorEndResult, False, serieValues.ControlOKMessageEng, serieValues.ControlOKMessageRus)
            End If

        End If

        Return CalculatorEndResult

    End Function

    ''' <summary>
    ''' Вычисление для B-
    ''' </summary>
    ''' <param name="measureData">Результаты измерений B-</param>
    ''' <param name="greenLR">Параметры линейной регресии для зеленого канала</param>
    ''' <param name="yellowLR">Параметры линейной регресси для желтого канала</param>
    ''' <param name="isRegressionsRight">Прошла ли линейная регрессия проверку на корректность</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateBminus(ByVal measureData As MeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData) As EndResultData

        ' Scores a Bminus tube. A VKO channel is a hit when the tube's green concentration is
        ' below C_VKOmax; any other channel with a non-empty ChannelBinding1 is a hit when its Ct
        ' is determined. Positive hits make the tube an error with the contamination message and
        ' list; VKO hits alone give the BminusVKOComment texts without the error flag; no hits
        ' give control-OK.
        Dim C_Green As Double
        Dim C_Yellow As Double

        Dim CalculatorEndResult As EndResultData = CalculateEndResultBase(measureData, greenLR, yellowLR, isRegressionsRight, serieValues, C_Green, C_Yellow)

        If isRegressionsRight Then

            Dim positivesDetected As Boolean = False

            Dim vkoDetected As Boolean = False

            Dim detectedContamination As Boolean = False
            Dim failureChannelBindingsText As New StringBuilder("(")
            Dim failureChannelBindingsTextRus As New StringBuilder("(")
            For Each point As PointData In measureData.All.Values
                If Not (point Is Nothing) Then
                    For Each channel As ChannelData In point.All.Values
                        If Not (channel Is Nothing) Then
                            detectedContamination = False
                            ' The VKO test compares C_Green, the concentration from the Mix1 green
                            ' Ct, with C_VKOmax, whichever VKO channel is being visited. With
                            ' C_VKOmax 1000 a C_Green of 250 is a hit. An undetermined green Ct
                            ' yields C_Green 0 through CalculateC, which is a hit whenever
                            ' C_VKOmax is positive.
                            If (channel.Info.IsVko) Then
                                If (C_Green < serieValues.C_VKOmax) Then
                                    ' если cэт. < c вко мах
                                    detectedContamination = True
                                    vkoDetected = True
                                End If

                            ElseIf Not String.IsNullOrEmpty(channel.Info.ChannelBinding1) Then

                                ' For non-VKO channels only presence matters: any determined Ct,
                                ' early or late, counts as contamination.
                                If (IsCtDetermined(channel.Ct)) Then
                                    detectedContamination = True
                                    positivesDetected = True
                                End If
                            End If
                            If (detectedContamination) Then
                                ' VKO hits get the FailureNeg suffix and positive hits FailurePos,
                                ' so one list can mix both kinds and still show which is which.
                                If channel.Info.IsVko Then
                                    AppendChannelBinding(failureChannelBindingsText, channel.Info.ChannelBinding1, serieValues.FailureNeg)
                                    AppendChannelBinding(failureChannelBindingsTextRus, channel.Info.ChannelBinding2, serieValues.FailureNeg)
                                Else
                                    AppendChannelBinding(failureChannelBindingsText, channel.Info.ChannelBinding1, serieValues.FailurePos)
                                    AppendChannelBinding(failureChannelBindingsTextRus, channel.Info.ChannelBinding2, serieValues.FailurePos)
                                End If

                            End If

                        End If
                    Next
                End If
            Next

            ' Positive hits win over VKO hits; the contamination text then lists both kinds with
            ' their suffixes.
            If positivesDetected Then
                SetResultErrorAndMessage(CalculatorEndResult, True, String.Format("{0} ({1})", serieValues.ContaminationMessageEng, failureChannelBindingsText.ToString()), String.Format("{0} ({1})", serieValues.ContaminationMessageRus, failureChannelBindingsTextRus.ToString()))
            ElseIf vkoDetected Then
                SetResultErrorAndMessage(CalculatorEndResult, False, serieValues.BminusVKOCommentEng, serieValues.BminusVKOCommentRus)
            Else
                SetResultErrorAndMessage(CalculatorEndResult, False, serieValues.ControlOKMessageEng, serieValues.ControlOKMessageRus)
            End If

        End If

        Return CalculatorEndResult

    End Function

    ''' <summary>
    ''' Вычисление для точки
    ''' </summary>
    ''' <param name="measureData">Результаты измерений точки</param>
    ''' <param name="greenLR">Параметры линейной регресии для зеленого канала</param>
    ''' <param name="yellowLR">Параметры линейной регресси для желтого канала</param>
    ''' <param name="isRegressionsRight">Прошла ли линейная регрессия проверку на корректность</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateEndResult(ByVal measureData As MeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData, ByVal A As Double, ByRef L As Double) As EndResultData

        ' Common quantity step for samples and positive controls. L starts at -1, a sentinel the
        ' callers test to know whether a quantity was computed. It stays -1 when a fit failed, and
        ' also when the green concentration is below C_VKOmax or NaN, in which case the tube gets
        ' the VKO reorder message as an error.
        Dim C_Green As Double
        Dim C_Yellow As Double

        Dim CalculatorEndResult As EndResultData = CalculateEndResultBase(measureData, greenLR, yellowLR, isRegressionsRight, serieValues, C_Green, C_Yellow)

        ' Если в точке нет С_Эт > c вко мах
        L = -1
        If isRegressionsRight Then
            ' The NaN test is needed because a NaN C_Green makes the less-than comparison False.
            ' Example: with C_VKOmax 500, a C_Green of 120 gives the reorder error and no
            ' quantity.
            If (C_Green < serieValues.C_VKOmax Or Double.IsNaN(C_Green)) Then
                SetResultErrorAndMessage(CalculatorEndResult, True, serieValues.VKOReorderCommentEng, serieValues.VKOReorderCommentRus)
            Else
                ' L is the yellow-to-green concentration ratio times CoeffB times A, evaluated
                ' left to right. Example: C_Yellow 5000, C_Green 10000, CoeffB 200 and A 4 give
                ' 0.5 × 200 × 4 = 400.
                L = C_Yellow / C_Green * serieValues.CoeffB * A
                ' ResME is L rounded; ResCopies is L × LMECoeff rounded, so 400 with LMECoeff 2.5
                ' gives 1000. No prefix or message is written here; CalculateSampleResult and
                ' CalculatePC add those.
                CalculatorEndResult.ResME.Result = Math.Round(L)
                CalculatorEndResult.ResCopies.Result = Math.Round(L * serieValues.LMECoeff)
            End If

        End If

        Return CalculatorEndResult

    End Function

    ''' <summary>
    ''' Вычисление для образца
    ''' </summary>
    ''' <param name="measureData">Результаты измерений образца</param>
    ''' <param name="greenLR">Параметры линейной регресии для зеленого канала</param>
    ''' <param name="yellowLR">Параметры линейной регресси для желтого канала</param>
    ''' <param name="isRegressionsRight">Прошла ли линейная регрессия проверку на корректность</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculateSampleResult(ByVal measureData As SampleMeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData) As EndResultData

        ' Scores a sample. The biomaterial chooses the multiplier A and the linear range:
        ' Plasma_0_2 uses the 0_2 set, Plasma_1 the 1 set, and NotDetermined and Plasma both fall
        ' through to the 0_1 set.
        Dim A As Double ' коэффициент разведения
        Dim LinMax As Double ' порог линейности максимум
        Dim LinMin As Double ' порог линейности минимум
        Dim L As Double ' количество молекул нуклеиновой кислоты возбудителя (Сн в мл.)
        If (measureData.Biomaterial = E_Biomaterials.Plasma_0_2) Then
            A = serieValues.CoeffA_0_2
            LinMax = serieValues.LinMax0_2ME
            LinMin = serieValues.LinMin0_2ME
        ElseIf (measureData.Biomaterial = E_Biomaterials.Plasma_1) Then
            A = serieValues.CoeffA_1
            LinMax = serieValues.LinMax1ME
            LinMin = serieValues.LinMin1ME
        Else
            A = serieValues.CoeffA_0_1
            LinMax = serieValues.LinMax0_1ME
            LinMin = serieValues.LinMin0_1ME
        End If

        ' L comes back through the ByRef argument; -1 means no quantity was computed, and the
        ' range check below is then skipped.
        Dim CalculatorEndResult As EndResultData = CalculateEndResult(measureData, greenLR, yellowLR, isRegressionsRight, serieValues, A, L)

        ' Если образец выходит за зону линейности
        If isRegressionsRight And L <> -1 Then
            ' Values above LinMax are reported as greater-than LinMax. Example: LinMax 10000000
            ' and L 25000000 give >10000000 ME, with copies rounded from 10000000 × LMECoeff;
            ' LinMax itself is stored in ResME unrounded.
            If L > LinMax Then
                ' Если L > Lmax, то присваиваем значение Lmax (Lmax - верхний порог линейности)
                CalculatorEndResult.ResME.Prefix = E_DigitalResultPrefix._GreaterThan
                CalculatorEndResult.ResME.Result = LinMax
                CalculatorEndResult.ResCopies.Prefix = E_DigitalResultPrefix._GreaterThan
                CalculatorEndResult.ResCopies.Result = Math.Round(LinMax * serieValues.LMECoeff)
            ElseIf L < LinMin Or Double.IsNaN(L) Or L = Double.PositiveInfinity Then
                CalculatorEndResult.ResME.Prefix = E_DigitalResultPrefix._LessThan
                CalculatorEndResult.ResME.Result = LinMin
                CalculatorEndResult.ResCopies.Prefix = E_DigitalResultPrefix._LessThan
                CalculatorEndResult.ResCopies.Result = Math.Round(LinMin * serieValues.LMECoeff)
            End If
        End If

        Return CalculatorEndResult

    End Function

    ''' <summary>
    ''' Вычисление для веществ контроля
    ''' </summary>
    ''' <param name="measureData">Результаты измерений веществ контроля</param>
    ''' <param name="greenLR">Параметры линейной регресии для зеленого канала</param>
    ''' <param name="yellowLR">Параметры линейной регресси для желтого канала</param>
    ''' <param name="isRegressionsRight">Прошла ли линейная регрессия проверку на корректность</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CalculatePC(ByVal measureData As MeasureData, ByVal greenLR As NumericalMethods.Approximation.LinearRegression, ByVal yellowLR As NumericalMethods.Approximation.LinearRegression, ByVal isRegressionsRight As Boolean, ByVal serieValues As SerieData, ByVal pcMin As Double, ByVal pcMax As Double) As EndResultData

        ' Scores a positive control: L is computed with A fixed to CoeffA_0_1, whatever the tube's
        ' biomaterial, and then checked against the open range between pcMin and pcMax.
        Dim L As Double ' количество молекул нуклеиновой кислоты возбудителя (Сн в мл.)

        Dim CalculatorEndResult As EndResultData = CalculateEndResult(measureData, greenLR, yellowLR, isRegressionsRight, serieValues, serieValues.CoeffA_0_1, L)

        ' Если результат вычисления попадает в диапазон, то образец считается отработанным,
        ' в противном случае - требуется перепостановка образца.
        If isRegressionsRight And L <> -1 Then
            ' Both bounds fail the control: with pcMin 1000 and pcMax 5000, an L of 1000 or 5000
            ' gives the reorder error, while 3000 passes with the control-OK message. The ResME
            ' and ResCopies values from CalculateEndResult stay in place either way.
            If (L <= pcMin Or L >= pcMax) Then
                ' перепостановка образца
                SetResultErrorAndMessage(CalculatorEndResult, True, serieValues.SampleReorderCommentEng, serieValues.SampleReorderCommentRus)
            Else
                SetResultErrorAndMessage(CalculatorEndResult, False, serieValues.ControlOKMessageEng, serieValues.ControlOKMessageRus)
            End If
        End If

        Return CalculatorEndResult

    End Function

#End Region

#Region "Строительные блоки"
    ''' <summary>
    '''  вычисление концентрации C_Эт.
    ''' </summary>
    ''' <param name="Ct">Время прохождения сигнала ПЦР образца двойной толщины от порогового сигнала.</param>
    ''' <param name="lr">линейная регрессия зависимости времени прохождения от log10(концентрации) тестового образца Ct = k * log (Cэт) + b</param>
    ''' <returns>Концентрация тестового вещества в ПЦР смеси Cэт.</returns>
    ''' <remarks></remarks>
    Public Function CalculateC(ByVal Ct As Double, ByVal lr As NumericalMethods.Approximation.LinearRegression) As Double

        ' Если точка не определена, то и количество молекул - 0
        If Not IsCtDetermined(Ct) Or lr.Slope = 0 Then
            ' Inverts the calibration line Ct = slope × log10(C) + intercept, giving C = 10^((Ct −
            ' intercept) / slope); an undetermined Ct or a zero slope gives 0 instead. Example:
            ' slope −3.3, intercept 40 and Ct 26.8 give (26.8 − 40) / −3.3 = 4, so C = 10000; Ct
            ' 30.1 gives 1000.
            Return 0
        Else
            ' x = (y - b) / k
            Return 10 ^ ((Ct - lr.Intercept) / lr.Slope)
        End If
    End Function

    ''' <summary>
    ''' Adds one channel binding followed by its suffix to a contamination list that CalculateKminus
    ''' or CalculateBminus is building.
    ''' </summary>
    Public Sub AppendChannelBinding(ByRef errComment As StringBuilder, ByVal channelBinding As String, ByVal sign As String)

        ' The builder starts as "(" with length 1, so Length > 1 means an entry is already present
        ' and a separator is needed. Example with sign "+": appending A to "(" gives "(A+", then B
        ' gives "(A+, B+".
        If (errComment.Length > 1) Then
            errComment.Append(", ")
        End If

        errComment.AppendFormat("{0}{1}", channelBinding, sign)

    End Sub

    ''' <summary>
    ''' Запись Ct
    ''' </summary>
    ''' <param name="measureData">Значения метчиков тестируемого образца</param>
    ''' <param name="endResult">Итоговый результат по пробирке для тестируемого образца</param>
    Public Sub FillCt(ByVal measureData As MeasureData, ByRef endResult As EndResultData)

        ' Copies each channel's Ct into the result slot found by the point's MixName and the
        ' channel's Info.Name. The result model has only Mix1 with Green and Yellow, so any other
        ' mix or channel name throws KeyNotFoundException, and a channel whose Info is Nothing
        ' throws NullReferenceException.
        For Each point As PointData In measureData.All.Values
            If Not (point Is Nothing) Then
                For Each channel As ChannelData In point.All.Values
                    If Not (channel Is Nothing) Then
                        ' The slot reached through the All dictionaries is the same object as
                        ' Mixes.Mix1.Channels.Green or Yellow, which Calculate later reads by
                        ' field.
                        endResult.AdditionalResults.Mixes.All(point.MixName).Channels.All(channel.Info.Name).Ct = channel.Ct
                    End If
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Вычисление для реагента
    ''' </summary>
    ''' <param name="measureData">Результаты измерений образца (точки)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateReagentEndResult(ByVal measureData As MeasureData, ByVal isError As Boolean, ByVal message1 As String, ByVal message2 As String) As EndResultData

        ' Builds a result for a calibrator repeat: Ct copied, quantities and concentrations NaN,
        ' and the given error flag and messages on both ResME and ResCopies. AddCalibrator calls
        ' it with no error and empty messages, then overwrites flag and messages once it knows the
        ' state of the shared failure flag.
        Dim CalculatorEndResult As New EndResultData

        FillAdditionalResultsWithEmptyValues(CalculatorEndResult)

        FillResultsWithEmptyValues(CalculatorEndResult)

        FillCt(measureData, CalculatorEndResult)

        ' Flag and messages are written to both ResME and ResCopies, so the two reported values
        ' never disagree.
        SetResultsError(CalculatorEndResult, isError)
        SetResultsErrorMessage(CalculatorEndResult, message1, message2)

        Return CalculatorEndResult
    End Function

    ''' <summary>
    ''' Заполняем значениями итоговые результаты для ПЦР смеси (N.D.)
    ''' </summary>
    ''' <param name="endResult">Итоговый результат в ПЦР смеси</param>
    Public Sub FillResultsWithEmptyValues(ByRef endResult As EndResultData)

        ' NaN marks not determined; Calculate passes these values through unchanged, so a caller
        ' sees NaN rather than 0 for a tube that was not quantified.
        endResult.ResCopies.Result = Double.NaN
        endResult.ResME.Result = Double.NaN

    End Sub

    ''' <summary>
    ''' Заполняем значениями промежуточные результаты для ПЦР смеси (N.D.)
    ''' </summary>
    ''' <param name="endResult">Итоговый результат в ПЦР смеси</param>
    Public Sub FillAdditionalResultsWithEmptyValues(ByRef endResult As EndResultData)

        ' Same convention for the two concentrations; CalculateEndResultBase overwrites them only
        ' when both fits passed.
        endResult.AdditionalResults.cDNA_HCV = Double.NaN
        endResult.AdditionalResults.cDNA_IC = Double.NaN

    End Sub

    ''' <summary>
    ''' Установка информации по результатам повторов
    ''' </summary>
    ''' <param name="repeatsEndResult">Набор данных об итоговом результате по повторам пробирок</param>
    ''' <param name="isError">Наличие ошибки</param>
    ''' <param name="errorMessage1">Сообщение об ошибке на 1-ом языке</param>
    ''' <param name="errorMessage2">Сообщение об ошибке на 2-ом языке</param>
    Public Sub SetResultErrorAndMessage(ByRef repeatsEndResult() As EndResultData, ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String)

        ' Applies one verdict to every repeat of a group; a Nothing array is ignored, which lets
        ' CheckCalibratorsRegression mark K1 and K2 even when one of them had no data.
        If Not (repeatsEndResult Is Nothing) Then
            For Each element As EndResultData In repeatsEndResult
                SetResultErrorAndMessage(element, isError, errorMessage1, errorMessage2)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Установка информации по результатам
    ''' </summary>
    ''' <param name="endResult">Информация об итоговом результате по пробирке</param>
    ''' <param name="isError">Наличие ошибки</param>
    ''' <param name="errorMessage1">Сообщение об ошибке на 1-ом языке</param>
    ''' <param name="errorMessage2">Сообщение об ошибке на 2-ом языке</param>
    Public Sub SetResultErrorAndMessage(ByRef endResult As EndResultData, ByVal isError As Boolean, ByVal errorMessage1 As String, ByVal errorMessage2 As String)

        ' Flag first, then messages; ResME and ResCopies always receive identical values.
        SetResultsError(endResult, isError)

        SetResultsErrorMessage(endResult, errorMessage1, errorMessage2)

    End Sub

    ''' <summary>
    ''' The same error flag goes on both reported quantities so they never disagree.
    ''' </summary>
    Public Sub SetResultsError(ByRef endResult As EndResultData, ByVal isError As Boolean)
        endResult.ResCopies.IsError = isError
        endResult.ResME.IsError = isError
    End Sub

    ''' <summary>
    ''' Message 1 fills the first-language slot and message 2 the second on both quantities; every
    ''' caller in this class passes the Eng text first.
    ''' </summary>
    Public Sub SetResultsErrorMessage(ByRef endResult As EndResultData, ByVal errorMessage1 As String, ByVal errorMessage2 As String)
        endResult.ResCopies.ErrorMessage1 = errorMessage1
        endResult.ResCopies.ErrorMessage2 = errorMessage2
        endResult.ResME.ErrorMessage1 = errorMessage1
        endResult.ResME.ErrorMessage2 = errorMessage2
    End Sub

    ''' <summary>
    ''' Получение параметров линейной регрессии
    ''' </summary>
    ''' <param name="kFailure">Были ли ошибки при построении линейной регресси</param>
    ''' <param name="lineReg">Построенная линейная регресси</param>
    ''' <param name="serieValues">Значения текущей серии</param>
    ''' <param name="resultsData">Контейнер с итоговыми результатами серии</param>
    ''' <param name="calibrationLine">Переменная, в которую будут записаны значения линии графика</param>
    ''' <param name="channelAddResults">Дополнительные значения по каналу ПЦР смеси</param>
    ''' <returns></returns>
    Public Function GetRegressionParams(ByVal kFailure As Boolean, ByVal lineReg As NumericalMethods.Approximation.LinearRegression, ByVal serieValues As SerieData, ByRef resultsData As EndResultsData, ByRef calibrationLine As CalculationLib.GraphComponents.GraphLine, ByRef channelAddResults As ChannelForMixAdditionalResultData) As Boolean

        ' Copies the fit into the graph line unrounded and into the run figures rounded: the
        ' absolute correlation to 4 places (−0.99876 becomes 0.9988), slope and intercept to 3.
        ' Every call writes these, whether or not the fit passes, so the graph and figures always
        ' show the fitted line.
        calibrationLine.K = lineReg.Slope
        calibrationLine.B = lineReg.Intercept
        channelAddResults.CorrCoeff = Math.Round(Math.Abs(lineReg.CorrelationCoefficient), 4)
        channelAddResults.K = Math.Round(calibrationLine.K, 3)
        channelAddResults.B = Math.Round(calibrationLine.B, 3)
        ' Efficiency 10^(−1/slope) − 1: a slope of −3.32 gives about 1.001 and −3.6 about 0.896. A
        ' slope of +0 makes −1/slope negative infinity and the efficiency exactly −1.
        channelAddResults.Efficiency = Math.Round(10 ^ (-1 / lineReg.Slope) - 1, 3)
        ' The correlation and efficiency checks run only when no calibrator repeat had an
        ' undetermined Ct; in that case the pass flag from CheckCalibratorsRegression is
        ' returned. When kFailure is already True, the checks are skipped and False is
        ' returned, so no control or sample is computed from the line.
        If (kFailure = False) Then
            ' kFailure is ByVal, so this assignment only shapes the return value;
            ' ExecuteCalculate's K_Failure is unchanged.
            kFailure = Not CheckCalibratorsRegression(lineReg, serieValues, resultsData)
        End If

        Return Not kFailure

    End Function

    ''' <summary>
    ''' Проверка правильности построения линейной регрессии
    ''' </summary>
    ''' <param name="lineReg">Построенная линейная регресси</param>
    ''' <param name="serieValues">Значения текущей серии</param>
    ''' <param name="resultsData">Контейнер с итоговыми результатами серии</param>
    ''' <returns>Прошла ли линейная регрессия проверку на корректность</returns>
    Public Function CheckCalibratorsRegression(ByRef lineReg As NumericalMethods.Approximation.LinearRegression, ByVal serieValues As SerieData, ByRef resultsData As EndResultsData) As Boolean

        ' Runs three independent checks on one fit and records each failure on both calibrator
        ' groups: zero slope, absolute correlation below CorrCoeffMin or NaN, and efficiency
        ' outside EffMin to EffMax. A later failed check overwrites the messages of an earlier
        ' one, so with a low correlation and a high efficiency the calibrators show the
        ' high-efficiency text. Any failure sets the run to Error with the CalibratorFailure
        ' comment, whichever check failed.
        Dim LinearRegressionWasGot As Boolean = True
        Dim effic As Double
        ' A zero slope also yields an efficiency of −1 below, so whenever EffMin is above −1 the
        ' low-efficiency message replaces this one.
        If lineReg.Slope = 0 Then
            ' Авария реагента. Не удалось получить регрессию по Калибраторам.
            ' Тест для всех ПБО невозможен. Пересчет результатов тестирования. 
            LinearRegressionWasGot = False
            SetResultErrorAndMessage(resultsData.Reagents.K1, True, serieValues.CalibratorFailureMessageEng, serieValues.CalibratorFailureMessageRus)
            SetResultErrorAndMessage(resultsData.Reagents.K2, True, serieValues.CalibratorFailureMessageEng, serieValues.CalibratorFailureMessageRus)

        End If

        ' NaN needs its own test because Math.Abs(NaN) < CorrCoeffMin is False. Example: with
        ' CorrCoeffMin 0.98, r = −0.975 fails and r = −0.99 passes.
        If (Math.Abs(lineReg.CorrelationCoefficient) < serieValues.CorrCoeffMin Or Double.IsNaN(lineReg.CorrelationCoefficient)) Then
            '     Авария реагента: коэффициент корреляции ниже допустимого,
            '     тест для всех ПБО невозможен. Пересчет результатов
            '     тестирования.
            LinearRegressionWasGot = False
            SetResultErrorAndMessage(resultsData.Reagents.K1, True, serieValues.R2FailureMessageEng, serieValues.R2FailureMessageRus)
            SetResultErrorAndMessage(resultsData.Reagents.K2, True, serieValues.R2FailureMessageEng, serieValues.R2FailureMessageRus)

        End If

        ' The bounds are inclusive: an efficiency exactly equal to EffMin or EffMax passes.
        effic = 10 ^ (-1 / lineReg.Slope) - 1
        If effic < serieValues.EffMin Then
            '     Авария ПЦР- детекции: эффективность ПЦР < Effmin, тест
            '     для всех ПБО невозможен. Пересчет результатов тестирования
            LinearRegressionWasGot = False
            SetResultErrorAndMessage(resultsData.Reagents.K1, True, serieValues.EfLowFailureMessageEng, serieValues.EfLowFailureMessageRus)
            SetResultErrorAndMessage(resultsData.Reagents.K2, True, serieValues.EfLowFailureMessageEng, serieValues.EfLowFailureMessageRus)

        ElseIf effic > serieValues.EffMax Then
            '     Авария ПЦР- детекции: эффективность ПЦР > Effmax, тест для
            '     всех ПБО невозможен. Пересчет результатов тестирования
            LinearRegressionWasGot = False
            SetResultErrorAndMessage(resultsData.Reagents.K1, True, serieValues.EfHighFailureMessageEng, serieValues.EfHighFailureMessageRus)
            SetResultErrorAndMessage(resultsData.Reagents.K2, True, serieValues.EfHighFailureMessageEng, serieValues.EfHighFailureMessageRus)

        End If

        ' Called once per channel, so when both fits fail the yellow call writes the calibrator
        ' messages last.
        If Not LinearRegressionWasGot Then
            resultsData.RunStatus = E_RunStatus.Error
            resultsData.RunComment1 = serieValues.CalibratorFailureMessageEng
            resultsData.RunComment2 = serieValues.CalibratorFailureMessageRus
        End If

        Return LinearRegressionWasGot

    End Function

    ''' <summary>
    ''' Добавление в результаты Калибратора параметров измерений и в матричное уравнение времени прохождения сигнала двойной толщины порогового
    ''' </summary>
    ''' <param name="calibratorRepeatsMeasureData">Набор данных о замеренных значения для Калибратора</param>
    ''' <param name="C_Green">Концентрация тестового вещества в ПЦР смеси по зеленому каналу</param>
    ''' <param name="C_Yellow">Концентрация тестового вещества в ПЦР смеси по жёлтому каналу</param>
    ''' <param name="calibratorRepeatsResultData">Набор данных об итоговом результате по калибратору</param>
    ''' <param name="greenLR">Переменная, в которую будут записываться значения по зеленому каналу в линейной регрессии</param>
    ''' <param name="yellowLR">Переменная, в которую будут записываться значения по жёлтому каналу в линейной регрессии</param>
    ''' <param name="resultsData">Контейнер с итоговыми результатами серии</param>
    ''' <param name="failure">Были ли ошибки при построении линейной регресси</param>
    ''' <param name="serieValues">Значения текущей серии</param>
    Public Sub AddCalibrator(ByVal calibratorRepeatsMeasureData() As MeasureData, ByVal C_Green As Double, ByVal C_Yellow As Double, ByRef calibratorRepeatsResultData() As EndResultData, ByRef greenLR As NumericalMethods.Approximation.LinearRegression, ByRef yellowLR As NumericalMethods.Approximation.LinearRegression, ByRef resultsData As EndResultsData, ByRef failure As Boolean, ByVal serieValues As SerieData)

        ' Adds one calibrator group to both regressions and creates one result per repeat.
        ' calibratorRepeatsResultData is ByRef and the caller passes the K1 or K2 field itself, so
        ' the ReDim replaces that field's array. When the group is Nothing, nothing is added and
        ' the field stays Nothing.
        If Not calibratorRepeatsMeasureData Is Nothing Then
            ReDim calibratorRepeatsResultData(calibratorRepeatsMeasureData.Length - 1)
            For i As Integer = 0 To calibratorRepeatsMeasureData.Length - 1

                ' Each repeat starts as an error-free result with its Ct copied; its verdict is
                ' set at the end of this iteration.
                calibratorRepeatsResultData(i) = CreateReagentEndResult(calibratorRepeatsMeasureData(i), False, "", "")

                ' Both channels of every repeat go into the fits at the group's known
                ' concentration, even when a Ct is undetermined; the failure flag is what keeps
                ' such a fit from being used for scoring.
                AddCalibrationPoint(C_Green, calibratorRepeatsMeasureData(i).Mix1.Green.Ct, greenLR, resultsData.Graphs.GreenCalibration.CalibrationPoints, failure)

                AddCalibrationPoint(C_Yellow, calibratorRepeatsMeasureData(i).Mix1.Yellow.Ct, yellowLR, resultsData.Graphs.YellowCalibration.CalibrationPoints, failure)

                ' Values and concentrations stay NaN: calibrators are reference points and get no
                ' quantity of their own.
                FillResultsWithEmptyValues(calibratorRepeatsResultData(i))

                FillAdditionalResultsWithEmptyValues(calibratorRepeatsResultData(i))
                ' The failure flag is shared across all repeats and both groups and is never
                ' reset, so the verdict depends on order: with K1 repeats OK, OK, failed, the
                ' first two get the calibrator-OK message and the third and every K2 repeat get
                ' the calibrator-failure message.
                If failure Then
                    SetResultsError(calibratorRepeatsResultData(i), True)
                    SetResultsErrorMessage(calibratorRepeatsResultData(i), serieValues.CalibratorFailureMessageEng, serieValues.CalibratorFailureMessageRus)

                Else
                    SetResultsError(calibratorRepeatsResultData(i), False)
                    SetResultsErrorMessage(calibratorRepeatsResultData(i), serieValues.CalibratorOKMessageEng, serieValues.CalibratorOKMessageRus)
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Добавление очередной точки для линии регрессии
    ''' </summary>
    ''' <param name="concentration">Концентрация вещества</param>
    ''' <param name="Ct">Значение Ct</param>
    ''' <param name="lineReg">Линейная регрессия</param>
    ''' <param name="graphPoints">Компоненты линий данных регресси для вывода на график</param>
    ''' <param name="failure">Были ли сбои при построенности регресси</param>
    Public Sub AddCalibrationPoint(ByVal concentration As Double, ByVal Ct As Double, ByRef lineReg As NumericalMethods.Approximation.LinearRegression, ByRef graphPoints As CalculationLib.GraphComponents.GraphPoints, ByRef failure As Boolean)
        ' Если Ct не определено, то отмечаем сбой калибратора
        Dim graphPoint As New CalculationLib.GraphComponents.GraphPoint
        ' X is log10 of the known concentration: 10000 gives 4, 0 gives negative infinity and a
        ' negative value NaN. Y is the raw Ct, including infinity or NaN for an undetermined
        ' reading.
        graphPoint.X = Math.Log10(concentration)
        graphPoint.Y = Ct
        graphPoints.Points.Add(graphPoint)
        ' The point enters the graph list and the regression in the same step, so graph points and
        ' fit data always match.
        lineReg.Add(graphPoint.X, graphPoint.Y)
        ' An undetermined Ct marks a calibrator failure; a determined one never clears a failure
        ' already set.
        If Not (IsCtDetermined(Ct)) Then
            failure = True
        End If
    End Sub

    ''' <summary>
    ''' Проверка наличия Ct у повторов
    ''' </summary>
    ''' <param name="repeatsMeasureData">Набор данных замеров повторов</param>
    ''' <returns>True, если найдены Ct в повторах </returns>
    Public Function CheckCtForNotNull(ByVal repeatsMeasureData() As MeasureData) As Boolean
        ' Nothing counts as no Ct; the loop returns at the first repeat that has one.
        If (repeatsMeasureData Is Nothing) Then
            Return False
        End If

        For Each repeatData As MeasureData In repeatsMeasureData
            If (CheckCtForNotNull(repeatData)) Then
                Return True
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Проверка наличия Ct у замера
    ''' </summary>
    ''' <param name="measureData">Набор данных замеров</param>
    ''' <returns>True, если найдены Ct в замере </returns>
    Public Function CheckCtForNotNull(ByVal measureData As MeasureData) As Boolean

        ' Looks at every mix and channel of the measure; a measure built without Mix1 has an empty
        ' dictionary and returns False.
        For Each point As PointData In measureData.All.Values
            If Not (point Is Nothing) Then
                For Each channel As ChannelData In point.All.Values
                    If Not (channel Is Nothing) Then
                        If (IsCtDetermined(channel.Ct)) Then
                            Return True
                        End If
                    End If
                Next
            End If
        Next

        Return False

    End Function

    Private Shared Function IsCtDetermined(ByVal ct As Double) As Boolean
        ' Undetermined means positive or negative infinity or NaN; every finite value, including 0
        ' and negatives, counts as determined. FilterCt relies on this by writing positive
        ' infinity over rejected values.
        Return Not Double.IsInfinity(ct) AndAlso Not Double.IsNaN(ct)
    End Function

    Private Shared Function GetCtState(ByVal ct As Double, ByVal ctmin As Double, ByVal ctmax As Double) As CtState
        ' Buckets a Ct against two limits; a Ct equal to a limit falls in the lower bucket. With
        ' ctmin 15 and ctmax 35: 15 is Low, 20 and 35 are Mid, 36 is High, and infinity or NaN is
        ' NotDetermined. Undefined is only the starting value and is never returned.
        Dim state As CtState = CtState.Undefined

        If (Not IsCtDetermined(ct)) Then
            state = CtState.NotDetermined
        Else
            If (ct <= ctmin) Then
                state = CtState.Low
            ElseIf (ct <= ctmax) Then
                state = CtState.Mid
            Else
                state = CtState.High
            End If
        End If

        Return state
    End Function

    Private Shared Function FilterCt(ByVal repeatsMeasureData() As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean

        ' Applies the minimum-Ct filter to every repeat of a group and reports whether any Ct was
        ' rejected; a Nothing group rejects nothing.
        Dim haveToReject As Boolean = False
        If (Not repeatsMeasureData Is Nothing) Then
            For Each repeatData As MeasureData In repeatsMeasureData
                ' Or rather than OrElse, so every repeat is still filtered after an earlier one
                ' has reported a rejection.
                haveToReject = haveToReject Or FilterCt(repeatData, minCt)
            Next
        End If

        Return haveToReject

    End Function

    Private Shared Function FilterCt(ByVal measureData As MeasureData, ByVal minCt As Dictionary(Of String, Double)) As Boolean

        Dim haveToReject As Boolean = False

        For Each point As PointData In measureData.All.Values
            If Not (point Is Nothing) Then
                For Each channel As ChannelData In point.All.Values
                    If Not (channel Is Nothing) Then
                        ' Determined Ct values at or below the channel's minimum are rejected:
                        ' with Green=12, a Ct of 12 becomes infinity while 12.01 stays. AndAlso
                        ' skips the lookup for undetermined values, but a determined Ct on a
                        ' channel name missing from the map throws KeyNotFoundException, so
                        ' MinCtParam must list every channel present.
                        If (IsCtDetermined(channel.Ct) AndAlso channel.Ct <= minCt(channel.Info.Name)) Then
                            ' Positive infinity is used because IsCtDetermined treats it as
                            ' undetermined, so the rejected reading behaves like a missing one in
                            ' every later step. The change is made on the filtered tree itself.
                            channel.Ct = Double.PositiveInfinity
                            haveToReject = True
                        End If
                    End If
                Next
            End If
        Next

        Return haveToReject

    End Function

    Private Shared Function FilterCt(ByVal FilteredRunResults As RunResultsData, ByVal SerieValues As SerieData) As Boolean
        ' Nothing or an empty MinCtParam turns the filter off before any parsing.
        If SerieValues.MinCtParam Is Nothing OrElse 0 = SerieValues.MinCtParam.Length Then
            Return False
        End If

        Dim ctMinDict As New Dictionary(Of String, Double)
        ' Entries are separated by ";" and split on "=". Example: "Green=12; Yellow = 14;" gives
        ' Green 12 and Yellow 14 after trimming, and the trailing empty entry is ignored.
        Dim dictValuesList As String() = SerieValues.MinCtParam.Split(New Char() {";"c})
        For Each dictValuePair As String In dictValuesList
            Dim keyValue As String() = dictValuePair.Split(New Char() {"="c})
            ' Entries without exactly one "=" are skipped silently, and so are entries whose key
            ' or value trims to empty.
            If (2 = keyValue.Length) Then
                Dim key As String = keyValue(0).Trim()
                Dim value As String = keyValue(1).Trim()
                If (key.Length > 0 AndAlso value.Length > 0) Then
                    ' Double.Parse uses the current culture, so the decimal separator must match
                    ' it; an unparseable number throws FormatException, and a repeated key throws
                    ' ArgumentException from Dictionary.Add.
                    ctMinDict.Add(key, Double.Parse(value))
                End If
            End If
        Next
        ' A text with no usable entries also turns the filter off.
        If (0 = ctMinDict.Count) Then
            Return False
        End If

        Dim haveToReject As Boolean = False

        ' Finds the reagent groups by reflection over ReagentsData's public fields: every field
        ' holding a MeasureData array is filtered, so a new group field added to ReagentsData is
        ' covered without changing this method.
        Dim reagentsType As Type = FilteredRunResults.Reagents.GetType
        Dim reagentsFields() As System.Reflection.FieldInfo = reagentsType.GetFields()

        For Each field As System.Reflection.FieldInfo In reagentsFields
            Dim measureDataList() As MeasureData
            ' TryCast yields Nothing for a group array that was never allocated, which is then
            ' skipped.
            measureDataList = TryCast(field.GetValue(FilteredRunResults.Reagents), MeasureData())
            If Not (measureDataList Is Nothing) Then
                haveToReject = haveToReject Or FilterCt(measureDataList, ctMinDict)
            End If
        Next

        ' Samples go through the single-measure overload one by one, since SampleMeasureData
        ' inherits MeasureData; the Samples array must exist, which Calculate ensures by always
        ' allocating it.
        For Each sample As SampleMeasureData In FilteredRunResults.Samples
            haveToReject = haveToReject Or FilterCt(sample, ctMinDict)
        Next

        Return haveToReject
    End Function

#End Region

    ''' <summary>
    ''' Series parameters read from context.SerieValues, one field per key of the same name; any
    ''' field whose key was missing keeps 0 or Nothing.
    ''' </summary>
    Public Class SerieData

        Public CorrCoeffMin As Double
        Public ContaminationMessageRus As String
        Public NoDataErrorMessageEng As String
        Public CalibratorsFailureMessageEng As String
        Public ControlOKMessageEng As String
        Public R2FailureMessageEng As String
        Public CalibratorOKMessageRus As String
        Public CalibratorOKMessageEng As String
        Public ContaminationMessageEng As String
        Public ReactionFailureMessageEng As String
        Public CalibratorFailureMessageRus As String
        Public CalibratorFailureMessageEng As String
        Public CalibratorsFailureMessageRus As String
        Public R2FailureMessageRus As String
        Public FailurePos As String
        Public ReactionFailureMessageRus As String
        Public NoDataErrorMessageRus As String
        Public ControlOKMessageRus As String
        Public SampleReorderCommentEng As String
        Public VKOReorderCommentEng As String
        Public SampleReorderCommentRus As String
        Public VKOReorderCommentRus As String
        Public PC1max As Double
        Public PC1min As Double
        Public CoeffA_0_1 As Double
        Public BminusVKOCommentRus As String
        Public BminusVKOCommentEng As String
        Public FailureNeg As String
        Public EfHighFailureMessageEng As String
        Public EfHighFailureMessageRus As String
        Public EfLowFailureMessageEng As String
        Public EfLowFailureMessageRus As String
        Public EffMax As Double
        Public EffMin As Double
        Public LinMin1ME As Double
        Public LinMax0_1ME As Double
        Public LinMax0_2ME As Double
        Public LinMax1ME As Double
        Public LinMin0_1ME As Double
        Public CoeffB As Double
        Public LinMin0_2ME As Double
        Public PC2max As Double
        Public CoeffA_1 As Double
        Public CoeffA_0_2 As Double
        Public PC2min As Double
        Public C_K2Yellow As Double
        Public C_K2Green As Double
        Public C_K1Green As Double
        Public C_K1Yellow As Double
        Public C_VKOmax As Double
        Public LMECoeff As Double
        Public MinCtParam As String
        Public CalibratorRepeatsMessageEng As String
        Public CalibratorRepeatsMessageRus As String

    End Class

    Public Class ChannelData

        ''' <summary>
        ''' Metadata from context.ChannelsInfo: Name picks the result slot in FillCt and the minimum
        ''' in FilterCt, while IsVko and the two bindings drive the Kminus and Bminus verdicts.
        ''' </summary>
        Public Info As CalculationLib.ChannelInfo
        ''' <summary>
        ''' Infinity or NaN means undetermined; FilterCt may overwrite this field on the filtered
        ''' tree.
        ''' </summary>
        Public Ct As Double
        Public FluorescenceValues As Double()

    End Class

    ''' <summary>
    ''' One mix of one tube: the channel dictionary, Green and Yellow shortcuts to its entries, and
    ''' the mix name FillCt uses to find the result slot.
    ''' </summary>
    Public Class PointData

        Public MixName As String
        Public Green As ChannelData
        Public Yellow As ChannelData

        Private _channels As Dictionary(Of String, ChannelData)
        ''' <summary>
        ''' Keeps the caller's dictionary itself, so All returns that same object; the shortcut
        ''' fields are set once here and stay Nothing for channels that are not present.
        ''' </summary>
        Public Sub New(ByVal channels As Dictionary(Of String, ChannelData))
            _channels = channels
            If (_channels.ContainsKey("Green")) Then
                Green = _channels("Green")
            End If
            If (_channels.ContainsKey("Yellow")) Then
                Yellow = _channels("Yellow")
            End If

        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, ChannelData)
            Get
                Return _channels
            End Get
        End Property

    End Class

    ''' <summary>
    ''' One tube: its mixes by name plus a Mix1 shortcut taken once, in the constructor, from the
    ''' same dictionary that All returns.
    ''' </summary>
    Public Class MeasureData

        Public Mix1 As PointData
        Private _mixes As Dictionary(Of String, PointData)
        Public Sub New(ByVal mixes As Dictionary(Of String, PointData))
            _mixes = mixes
            If (_mixes.ContainsKey("Mix1")) Then
                Mix1 = _mixes("Mix1")
            End If
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, PointData)
            Get
                Return _mixes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A sample tube with its attributes; Biomaterial selects A and the linear range in
    ''' CalculateSampleResult.
    ''' </summary>
    Public Class SampleMeasureData
        Inherits MeasureData

        Public Biomaterial As E_Biomaterials
        Public Age As Double
        Public Sex As CalculationLib.E_Sex

        Public Sub New(ByVal mixesDict As Dictionary(Of String, PointData))
            MyBase.New(mixesDict)
        End Sub

    End Class

    ''' <summary>
    ''' Repeats per reagent group, each Nothing when the group had no data. FilterCt finds these
    ''' fields by reflection, so every field here of type MeasureData() gets filtered.
    ''' </summary>
    Public Class ReagentsData

        Public K1 As MeasureData()
        Public K2 As MeasureData()
        Public PC1 As MeasureData()
        Public PC2 As MeasureData()
        Public Bminus As MeasureData()
        Public Kminus As MeasureData()

    End Class

    Public Class RunDataForChannel

        Public Threashold As Double

    End Class

    Public Class RunData

        Public Green As New RunDataForChannel
        Public Yellow As New RunDataForChannel

    End Class

    ''' <summary>
    ''' One measurement set. Reagents and RunValues are created with the object, while Samples stays
    ''' Nothing until Calculate allocates it.
    ''' </summary>
    Public Class RunResultsData

        Public Samples As SampleMeasureData()
        Public Reagents As New ReagentsData
        Public RunValues As New RunData

    End Class

    ''' <summary>
    ''' Per-repeat results mirroring ReagentsData; each array is Nothing until AddCalibrator or
    ''' ExecuteCalculate allocates it, which Calculate checks before translating.
    ''' </summary>
    Public Class ReagentsEndResultsData

        Public K1 As EndResultData()
        Public K2 As EndResultData()
        Public PC1 As EndResultData()
        Public PC2 As EndResultData()
        Public Bminus As EndResultData()
        Public Kminus As EndResultData()

    End Class

    Public Class SampleChannelForMixAdditionalResultData

        Public Ct As Double

    End Class

    ''' <summary>
    ''' Per-tube Ct result slots. Field initializers run before the constructor body, so Green and
    ''' Yellow already exist when they are added to the dictionary; both views then refer to the
    ''' same objects, which lets FillCt write by name and Calculate read by field.
    ''' </summary>
    Public Class SampleChannelsForMixAdditionalResultData

        Public Green As New SampleChannelForMixAdditionalResultData
        Public Yellow As New SampleChannelForMixAdditionalResultData

        Private _channels As New Dictionary(Of String, SampleChannelForMixAdditionalResultData)

        Public Sub New()
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, SampleChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property

    End Class

    Public Class SampleMixAdditionalResultData

        Public Channels As New SampleChannelsForMixAdditionalResultData

    End Class

    ''' <summary>
    ''' Same dual view for mixes: Mix1 and All("Mix1") are one object, and Mix1 is the only entry,
    ''' which is why FillCt needs MixName to be Mix1.
    ''' </summary>
    Public Class SampleMixesAdditionalResultData

        Public Mix1 As New SampleMixAdditionalResultData

        Private _mixes As New Dictionary(Of String, SampleMixAdditionalResultData)

        Public Sub New()
            _mixes.Add("Mix1", Mix1)
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, SampleMixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Per-tube extras: cDNA_HCV holds the rounded yellow concentration, cDNA_IC the rounded green
    ''' one, both NaN until computed.
    ''' </summary>
    Public Class SampleAdditionalResultData

        Public cDNA_HCV As Double
        Public cDNA_IC As Double
        Public Mixes As New SampleMixesAdditionalResultData

    End Class

    ''' <summary>
    ''' Run-level figures for one channel's calibration line, written by GetRegressionParams with
    ''' the rounding shown there.
    ''' </summary>
    Public Class ChannelForMixAdditionalResultData

        Public CorrCoeff As Double
        Public B As Double
        Public K As Double
        Public Efficiency As Double

    End Class

    ''' <summary>
    ''' Dual view of the run-level channel figures, built the same way as the per-tube version so
    ''' that Green and Yellow are reachable both by field and by name.
    ''' </summary>
    Public Class ChannelsForMixAdditionalResultData

        Public Green As New ChannelForMixAdditionalResultData
        Public Yellow As New ChannelForMixAdditionalResultData

        Private _channels As New Dictionary(Of String, ChannelForMixAdditionalResultData)

        Public Sub New()
            _channels.Add("Green", Green)
            _channels.Add("Yellow", Yellow)
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, ChannelForMixAdditionalResultData)
            Get
                Return _channels
            End Get
        End Property

    End Class

    Public Class MixAdditionalResultData

        Public Channels As New ChannelsForMixAdditionalResultData

    End Class

    ''' <summary>
    ''' Dual view of the run-level mixes, holding a single Mix1 entry that is the same object as the
    ''' Mix1 field.
    ''' </summary>
    Public Class MixesAdditionalResultData

        Public Mix1 As New MixAdditionalResultData

        Private _mixes As New Dictionary(Of String, MixAdditionalResultData)

        Public Sub New()
            _mixes.Add("Mix1", Mix1)
        End Sub

        Public ReadOnly Property All() As Dictionary(Of String, MixAdditionalResultData)
            Get
                Return _mixes
            End Get
        End Property

    End Class

    Public Class AdditionalResultData

        Public Mixes As New MixesAdditionalResultData

    End Class

    ''' <summary>
    ''' Run-level extras, reached by Calculate as AdditionalResults.Mixes.Mix1.Channels.Green and
    ''' Yellow.
    ''' </summary>
    Public Class RunAdditionalResultData

        Public Mixes As New MixesAdditionalResultData

    End Class

    ''' <summary>
    ''' One tube's result. ResME and ResCopies are created with the object, so scoring code can set
    ''' their fields without checking for Nothing.
    ''' </summary>
    Public Class EndResultData

        Public ResME As New CalculationLib.DigitalTestResult
        Public ResCopies As New CalculationLib.DigitalTestResult
        Public AdditionalResults As New SampleAdditionalResultData

    End Class

    ''' <summary>
    ''' Green calibration graph: the line from GetRegressionParams and the points from
    ''' AddCalibrationPoint.
    ''' </summary>
    Public Class GreenCalibrationData

        Public CalibrationLine As New CalculationLib.GraphComponents.GraphLine
        Public CalibrationPoints As New CalculationLib.GraphComponents.GraphPoints

    End Class

    ''' <summary>
    ''' Yellow calibration graph, filled the same way from the yellow regression and the yellow
    ''' calibrator points.
    ''' </summary>
    Public Class YellowCalibrationData

        Public CalibrationLine As New CalculationLib.GraphComponents.GraphLine
        Public CalibrationPoints As New CalculationLib.GraphComponents.GraphPoints

    End Class

    Public Class GraphsData

        Public GreenCalibration As New GreenCalibrationData
        Public YellowCalibration As New YellowCalibrationData

    End Class

    ''' <summary>
    ''' Whole-run result built by ExecuteCalculate. Samples and the reagent arrays start as Nothing;
    ''' Graphs and AdditionalResults exist from construction, so Calculate can read them even after
    ''' the early no-Ct return.
    ''' </summary>
    Public Class EndResultsData

        Public Samples As EndResultData()
        Public Reagents As New ReagentsEndResultsData
        ''' <summary>
        ''' Assigning Nothing gives the enum's zero value; ExecuteCalculate sets NoErrors explicitly
        ''' before any check.
        ''' </summary>
        Public RunStatus As CalculationLib.E_RunStatus = Nothing
        Public RunComment1 As String
        Public RunComment2 As String
        Public Graphs As New GraphsData
        Public AdditionalResults As New RunAdditionalResultData

    End Class

    ''' <summary>
    ''' Bit flags: NotDetermined 1, High 2, Mid 4 and Low 8 are the single states GetCtState
    ''' returns, and the remaining members are unions of them.
    ''' </summary>
    Private Enum CtState
        Undefined = 0
        NotDetermined = 1
        High = 2
        Mid = 4
        Low = 8
        ''' <summary>
        ''' Determined 14 = High + Mid + Low; BelowMax 12 = Mid + Low; HighOrMid 6 = High + Mid;
        ''' AboveMin 7 = NotDetermined + High + Mid; AboveMax 3 = NotDetermined + High; Any 15
        ''' combines all four.
        ''' </summary>
        Determined = 14
        BelowMax = 12
        HighOrMid = 6
        AboveMin = 7
        AboveMax = 3
        Any = 15
    End Enum

    ''' <summary>
    ''' Member names match the strings Calculate maps from the context; CalculateSampleResult gives
    ''' NotDetermined and Plasma the same 0_1 coefficient and linear range.
    ''' </summary>
    Public Enum E_Biomaterials
        NotDetermined = 0
        Plasma_1 = 1
        Plasma_0_2 = 2
        Plasma = 3
    End Enum

End Class
