' A short example that plays the host program's part: it reads a run file (JSON), hands the
' plug-in a CalculationContext through CalculationLib.ICalculator and prints every result.
' Usage: dotnet run --project example -- example/run.json
Module Program

    ''' <summary>
    ''' Returns the process exit code: 2 when the argument count is not exactly one, 0 after
    ''' printing. A missing file, malformed JSON or absent result key ends in an exception rather
    ''' than a code.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Example <run file>")
            Return 2
        End If
        ' The plug-in is reached only through ICalculator, the same way the host reaches it.
        Dim calculator As ICalculator = New Calculator.Calculator()
        Dim result As ResultContext = calculator.Calculate(ReadRun(IO.File.ReadAllText(args(0))))

        Console.WriteLine("Run status: {0}", result.RunStatus)
        Console.WriteLine("Run messages: {0} | {1}", result.ErrorMessage1, result.ErrorMessage2)
        ' Assumes the run file defines a mix named Mix1 with Green and Yellow channels; Dictionary
        ' indexing throws KeyNotFoundException for any missing name.
        For Each channel As String In {"Green", "Yellow"}
            Dim values As Dictionary(Of String, Double) = result.AdditionalMixResults("Mix1").ChannelResults(channel).Results
            Console.WriteLine("Mix1 {0}: CorrCoeff {1}, K {2}, B {3}, Efficiency {4}", channel, values("CorrCoeff"), values("K"), values("B"), values("Efficiency"))
        Next
        For Each graph As KeyValuePair(Of String, GraphContext) In result.Graphs
            ' Components holds Object values, so reading a GraphLine here and Points below relies
            ' on late binding and needs Option Strict Off.
            Dim line As GraphComponents.GraphLine = graph.Value.Components("CalibrationLine")
            Console.WriteLine("Graph {0}: line K {1}, B {2}", graph.Key, line.K, line.B)
            For Each point As GraphComponents.GraphPoint In graph.Value.Components("CalibrationPoints").Points
                Console.WriteLine("  point X {0}, Y {1}", point.X, point.Y)
            Next
        Next
        ' Repeats are numbered from 1 within each reagent, so the second repeat of a reagent
        ' prints with " #2" after its name.
        For Each group As KeyValuePair(Of String, List(Of EndResult)) In result.ReagentResults
            For i As Integer = 0 To group.Value.Count - 1
                PrintEndResult(group.Key & " #" & (i + 1), group.Value(i))
            Next
        Next
        For i As Integer = 0 To result.SamplesResults.Count - 1
            PrintEndResult("Sample #" & (i + 1), result.SamplesResults(i))
        Next
        Return 0
    End Function

    ''' <summary>
    ''' TestResults entries are typed TestResult; ResME and ResCopies are read as DigitalTestResult,
    ''' which throws InvalidCastException if the plug-in stored a plain TestResult.
    ''' </summary>
    Sub PrintEndResult(ByVal title As String, ByVal result As EndResult)
        Console.WriteLine(title)
        For Each name As String In {"ResME", "ResCopies"}
            Dim test As DigitalTestResult = result.TestResults(name)
            Console.WriteLine("  {0}: {1} {2}, error {3}, {4} | {5}", name, test.Prefix, test.Result, test.IsError, test.ErrorMessage1, test.ErrorMessage2)
        Next
        Dim channels As Dictionary(Of String, AdditionalResultForChannel) = result.AdditionalMixResults("Mix1").ChannelResults
        Console.WriteLine("  cDNA_IC {0}, cDNA_HCV {1}, Ct Green {2}, Ct Yellow {3}", result.AdditionalResults("cDNA_IC"), result.AdditionalResults("cDNA_HCV"), channels("Green").Results("Ct"), channels("Yellow").Results("Ct"))
    End Sub

    ''' <summary>
    ''' Builds the context from the run file. This host does no curve processing of its own, so
    ''' the same measurements fill the source, processed and filtered values.
    ''' </summary>
    Function ReadRun(ByVal json As String) As CalculationContext
        ' JsonDocument.Parse throws JsonException on malformed text, and each GetProperty below
        ' throws KeyNotFoundException when its section is absent, so every section is required.
        Dim root As JsonElement = JsonDocument.Parse(json).RootElement
        Dim context As New CalculationContext
        ' Series values keep their JSON names as keys and go through ToValue, so numbers arrive as
        ' Double and text as String.
        For Each item As JsonProperty In root.GetProperty("SerieValues").EnumerateObject()
            context.SerieValues(item.Name) = ToValue(item.Value)
        Next
        ' ChannelsInfo nests mix name, then channel name, then the four ChannelInfo fields, each
        ' of which must be present.
        For Each mix As JsonProperty In root.GetProperty("ChannelsInfo").EnumerateObject()
            context.ChannelsInfo(mix.Name) = New Dictionary(Of String, ChannelInfo)
            For Each channel As JsonProperty In mix.Value.EnumerateObject()
                Dim info As New ChannelInfo
                info.Name = channel.Value.GetProperty("Name").GetString()
                info.IsVko = channel.Value.GetProperty("IsVko").GetBoolean()
                info.ChannelBinding1 = channel.Value.GetProperty("ChannelBinding1").GetString()
                info.ChannelBinding2 = channel.Value.GetProperty("ChannelBinding2").GetString()
                context.ChannelsInfo(mix.Name)(channel.Name) = info
            Next
        Next
        Dim measured As New MeasuredValues
        For Each reagent As JsonProperty In root.GetProperty("ReagentValues").EnumerateObject()
            ' Each reagent name maps to an array of repeats, kept in file order as a List.
            measured.ReagentValues(reagent.Name) = reagent.Value.EnumerateArray().Select(AddressOf ReadMeasure).ToList()
        Next
        measured.Samples = root.GetProperty("Samples").EnumerateArray().Select(AddressOf ReadMeasure).ToList()
        ' All three properties point at one MeasuredValues object, so anything the calculator
        ' changes through one is seen through the others.
        context.SourceMeasuredValues = measured
        context.ProcessedMeasuredValues = measured
        context.FilteredMeasuredValues = measured
        Return context
    End Function

    Function ReadMeasure(ByVal element As JsonElement) As MeasureContext
        Dim measure As New MeasureContext
        Dim value As JsonElement
        ' Biomaterial and Age are optional: a missing one leaves Nothing or 0, and Sex is never
        ' read, staying NotDetermined.
        If element.TryGetProperty("Biomaterial", value) Then measure.Biomaterial = value.GetString()
        If element.TryGetProperty("Age", value) Then measure.Age = value.GetDouble()
        ' Points is required and nests mix name, then channel name, then that channel's named
        ' values such as Ct.
        For Each mix As JsonProperty In element.GetProperty("Points").EnumerateObject()
            Dim point As New PointContext
            For Each channel As JsonProperty In mix.Value.EnumerateObject()
                Dim values As New Dictionary(Of String, Object)
                For Each item As JsonProperty In channel.Value.EnumerateObject()
                    values(item.Name) = ToValue(item.Value)
                Next
                point.Channels(channel.Name) = New ChannelContext With {.Values = values}
            Next
            measure.Points(mix.Name) = point
        Next
        Return measure
    End Function

    ''' <summary>
    ''' Numbers become Double, number arrays Double(), text String; null is a Ct that was not
    ''' detected and becomes Double.NaN.
    ''' </summary>
    Function ToValue(ByVal element As JsonElement) As Object
        ' Case Else calls GetString, which returns the text for strings but throws
        ' InvalidOperationException for true, false or object values.
        Select Case element.ValueKind
            Case JsonValueKind.Number
                Return element.GetDouble()
            Case JsonValueKind.Array
                ' An array must hold only numbers, since GetDouble throws on anything else; [1,
                ' 2.5] becomes a Double() of 1.0 and 2.5.
                Return element.EnumerateArray().Select(Function(item) item.GetDouble()).ToArray()
            Case JsonValueKind.Null
                Return Double.NaN
            Case Else
                Return element.GetString()
        End Select
    End Function

End Module
