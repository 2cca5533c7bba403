<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test builds a drawing as the example's input lines, then calls the rule as the host does.
Public Class RuleTests

    ''' <summary>
    ''' This fixture is prepended to every `Load`. MH2 has sump elevation 96, and MH1 and MH3 keep
    ''' the default 0. A test that declares MH2 or MH3 again replaces the entry, and its pipes
    ''' connect to the newer structure.
    ''' </summary>
    Private Shared ReadOnly Structures As String() = {"surface 100 -0.01 0", "structure MH1 Structure", "structure MH2 Structure 96", "structure MH3 Structure"}
    ''' <summary>
    ''' P1 enters MH2 at (50,0,97.6) from MH1 at (0,0,98), with outer size 0.5, wall 0.05 and the
    ''' surface as reference.
    ''' </summary>
    Private Const P1 As String = "pipe P1 MH1 MH2 0 0 98 50 0 97.6 0.5 0.05 StartToEnd surface"
    ''' <summary>
    ''' P2Level leaves MH2 level at 97 over a 70-unit run with outer size 0.7. It has no surface
    ''' unless a test appends " surface" as field 13.
    ''' </summary>
    Private Const P2Level As String = "pipe P2 MH2 MH3 50 0 97 120 0 97 0.7 0.05 StartToEnd"

    Private Shared Function Load(ByVal ParamArray lines As String()) As RuleTemplate
        ' The test's lines come after the fixture, so their declarations win.
        Return Host.Load(Structures.Concat(lines).ToArray())
    End Function

    Private Shared Function Apply(ByVal ParamArray lines As String()) As PipeNetworkState
        ' `RunRule` calls all four entry points, unlike the tests that call only `ValidateRule`.
        Host.RunRule(Load(lines))
        Return PipeNetworkState.Current
    End Function

    Private Shared Function Pipe(ByVal name As String) As Pipe
        Return CType(Host.Parts(name), Pipe)
    End Function

    Private Shared Function Struct(ByVal name As String) As [Structure]
        Return CType(Host.Parts(name), [Structure])
    End Function

    Private Shared Function Message(ByVal state As PipeNetworkState, ByVal key As String) As String
        Dim text As String = Nothing
        ' Nothing means no entry for the key, which is kept apart from an entry holding "".
        Return If(state.ErrorMessages.TryGetValue(key, text), text, Nothing)
    End Function

    <Fact>
    Public Sub CoverAndSlopePlacesThePipeBetweenCoverLimitsAndWritesBackCoverAndSlope()
        ' Numeric keys are rule resource ids resolved through `Host.Key`. The literal setting
        ' names are stored on MH2 unchanged.
        Dim state As PipeNetworkState = Apply(P1, P2Level & " surface", "current pipe P2", "layout yes 97.6", "rule CoverAndSlope",
            "setting MH2 long 131 0", "setting MH2 double 125 0", "setting MH2 double OuterDiameterOrWidth 0.5", "setting MH2 double LastPipeWallThickness 0.05",
            "double 106 0.5", "double 107 5", "double 111 1.5", "double 112 3")
        ' Same crown as P1 (97.6 + 0.2 - 0.3), then the end is lowered to the minimum cover.
        Assert.Equal(97.5, Pipe("P2").StartPoint.Z, 6)
        ' 96.95 plus 0.35 (half the 0.7 outer size) plus the 1.5 cover makes 98.8, which the
        ' expected numbers take as the ground at x 120 (100 less 0.01 × 120).
        Assert.Equal(96.95, Pipe("P2").EndPoint.Z, 6)
        ' The carried elevation is the placed end, handed on to the next pipe.
        Assert.Equal(96.95, state.LastPipeElevation, 6)
        Assert.Equal(1.5, state.ParamsDouble.Value("Minimum Cover"), 6)
        ' 1.65 is the start's cover: ground 99.5 at x 50, less 97.5, less 0.35.
        Assert.Equal(1.65, state.ParamsDouble.Value("Maximum Cover"), 6)
        ' The placed fall, 0.55 over 70, is about 0.786 percent, and 0.79 is that to two decimals.
        Assert.Equal(0.79, state.ParamsDouble.Value("Minimum Slope"), 6)
        Assert.Empty(state.ErrorMessages)
    End Sub

    <Theory>
    <InlineData("yes", 0, 97.5)>
    <InlineData("yes", 1, 97.35)>
    <InlineData("yes", 2, 97.7)>
    <InlineData("no", 1, 97.6)>
    Public Sub CoverAndSlopeAdjustsTheCarriedElevationByTheStartStructureSettingThenFollowsTheMinimumSlope(layout As String, setting As Integer, start As Double)
        ' Only the mode setting and layout change between cases. With layout "no", the start stays
        ' at the carried 97.6.
        Dim state As PipeNetworkState = Apply(P1, P2Level, "current pipe P2", "layout " & layout & " 97.6", "rule CoverAndSlope",
            "setting MH2 long 131 " & setting, "setting MH2 double 125 0.25", "setting MH2 double OuterDiameterOrWidth 0.5", "setting MH2 double LastPipeWallThickness 0.05",
            "double 106 0.5", "double 107 5", "double 111 1.5", "double 112 3")
        Assert.Equal(start, Pipe("P2").StartPoint.Z, 6)
        ' 0.35 is 0.5 percent of the 70-unit run, the 0.5 this test passes.
        Assert.Equal(start - 0.35, Pipe("P2").EndPoint.Z, 6)
        Assert.Equal(start - 0.35, state.LastPipeElevation, 6)
    End Sub

    <Fact>
    Public Sub CoverAndSlopeValidationFlagsOnlyTheLimitsThatAreExceeded()
        ' P2 falls 7 over 70, which is 10 percent. Only `ValidateRule` runs, so the pipe keeps its
        ' input elevations.
        Dim rule As RuleTemplate = Load(P1, "pipe P2 MH2 MH3 50 0 97 120 0 90 0.7 0.05 StartToEnd surface", "current pipe P2", "rule CoverAndSlope",
            "double 106 0.5", "double 107 5", "double 111 1.5", "double 112 3")
        rule.ValidateRule()
        Dim state As PipeNetworkState = PipeNetworkState.Current
        ' End cover is 98.8 − 90 − 0.35 = 8.45, above the limit 3. Start cover is 99.5 − 97 − 0.35
        ' = 2.15, not below 1.5.
        Assert.Equal("Maximum cover is exceeded", Message(state, "Maximum Cover"))
        Assert.Equal("Maximum slope is exceeded", Message(state, "Maximum Slope"))
        ' Limits that are met leave no entry at all, not an empty one.
        Assert.Null(Message(state, "Minimum Cover"))
        Assert.Null(Message(state, "Minimum Slope"))
        Assert.Equal(10.0, state.ParamsDouble.Value("Maximum Slope"), 6)
    End Sub

    <Fact>
    Public Sub PipeCoverKeepsThePipesFallWithinTheCoverAndClearsTheMessages()
        Dim state As PipeNetworkState = Apply(P1, P2Level & " surface", "current pipe P2", "layout no 97.6", "rule PipeCover",
            "double 111 1.5", "double 112 3")
        ' These numbers agree with `ApplyForSurface` with coverOnly. The start ground is 99.5 −
        ' 0.35 = 99.15, and 97.6 lies between 96.15 and 97.65. The level end at 97.6 is clamped to
        ' 98.45 − 1.5 = 96.95.
        Assert.Equal(97.6, Pipe("P2").StartPoint.Z, 6)
        Assert.Equal(96.95, Pipe("P2").EndPoint.Z, 6)
        ' After placement the messages are present but empty.
        Assert.Equal("", Message(state, "Minimum Cover"))
        Assert.Equal("", Message(state, "Maximum Cover"))
        Assert.Equal(1.5, state.ParamsDouble.Value("Minimum Cover"), 6)
    End Sub

    <Fact>
    Public Sub PipeCoverValidationSetsMessagesOnlyAgainstASurface()
        ' Start cover is 99.5 − 99 − 0.35 = 0.15, under 1.5. End cover is 8.45, over 3.
        Dim rule As RuleTemplate = Load(P1, "pipe P2 MH2 MH3 50 0 99 120 0 90 0.7 0.05 StartToEnd surface", "current pipe P2", "rule PipeCover", "double 111 1.5", "double 112 3")
        rule.ValidateRule()
        Assert.Equal("Minimum cover is exceeded", Message(PipeNetworkState.Current, "Minimum Cover"))
        Assert.Equal("Maximum cover is exceeded", Message(PipeNetworkState.Current, "Maximum Cover"))
        ' The same limits with no reference surface give no messages.
        rule = Load(P1, P2Level, "current pipe P2", "rule PipeCover", "double 111 1.5", "double 112 3")
        rule.ValidateRule()
        Assert.Empty(PipeNetworkState.Current.ErrorMessages)
    End Sub

    <Theory>
    <InlineData(105.0, "Maximum Length", "Exceeds the maximum pipe length by 5")>
    <InlineData(8.0, "Minimum Length", "Exceeds the minimum pipe length by 2")>
    Public Sub PipeLengthFlagsALengthOutsideTheLimitsAndWritesItBack(length As Double, key As String, text As String)
        ' A level pipe from x 0 to the given length, checked against the limits 100 and 10: 105 is
        ' 5 over and 8 is 2 under.
        Dim state As PipeNetworkState = Apply("pipe P2 MH2 MH3 0 0 97 " & length & " 0 97 0.7 0.05 StartToEnd", "current pipe P2", "rule PipeLength", "double 120 100", "double 121 10")
        Assert.Equal(text, Message(state, key))
        Assert.Single(state.ErrorMessages)
        ' Both length outputs are written with the actual length, whichever limit fails.
        Assert.Equal(length, state.ParamsDouble.Value("Maximum Length"), 6)
        Assert.Equal(length, state.ParamsDouble.Value("Minimum Length"), 6)
    End Sub

    <Theory>
    <InlineData(0.5, "Maximum pipe size is exceeded")>
    <InlineData(1.0, Nothing)>
    Public Sub MaximumPipeSizeWritesTheLargestInnerSizeAndFlagsWhenExceeded(maximum As Double, text As String)
        ' MH2 joins P1, inner 0.4 (0.5 less two 0.05 walls), and P2, inner 0.6. The larger inner
        ' size, 0.6, is written back.
        Dim state As PipeNetworkState = Apply(P1, P2Level, "current structure MH2", "rule MaximumPipeSize", "double 140 " & maximum)
        Assert.Equal(0.6, state.ParamsDouble.Value("Maximum Pipe Diameter or Width"), 6)
        Assert.Equal(text, Message(state, "Maximum Pipe Diameter or Width"))
    End Sub

    <Theory>
    <InlineData(0, 97.4, 1.1)>
    <InlineData(1, 97.5, 1.2)>
    <InlineData(2, 97.6, 1.3)>
    Public Sub PipeToPipeMatchPlacesTheStartByTheLowestIncomingPipeAndResizesTheStructure(match As Integer, start As Double, sump As Double)
        ' P0 is a second pipe into MH2, ending at 97.9. P2 falls 0.5, from 98 to 97.5.
        Dim state As PipeNetworkState = Apply(P1, "pipe P0 MH1 MH2 0 10 98 50 0 97.9 0.5 0.05 StartToEnd", "pipe P2 MH2 MH3 50 0 98 120 0 97.5 0.7 0.05 Forward",
            "current pipe P2", "rule PipeToPipeMatch", "long 124 " & match, "double 125 0.1")
        Assert.Equal(start, Pipe("P2").StartPoint.Z, 6)
        ' The end follows the matched start by the pipe's slope before the match.
        Assert.Equal(start - 0.5, Pipe("P2").EndPoint.Z, 6)
        Assert.Equal(start - 0.5, state.LastPipeElevation, 6)
        ' Each 0.1 rise in the expected start goes with a 0.1 larger sump depth.
        Assert.Equal(sump, Struct("MH2").SumpDepth, 6)
    End Sub

    <Fact>
    Public Sub PipeToPipeMatchValidationFlagsAnEndThatIsNotAStructure()
        ' MH3 is redeclared as a junction, so P2 no longer runs pipe to pipe and its start stays
        ' at the input 97.
        Dim state As PipeNetworkState = Apply("structure MH3 JunctionStructure", P2Level, "current pipe P2", "rule PipeToPipeMatch", "long 124 0", "double 125 0")
        Assert.Equal("Rule applies to pipe only runs", Message(state, "Pipe to Pipe Match"))
        Assert.Equal(97.0, Pipe("P2").StartPoint.Z, 6)
    End Sub

    <Fact>
    Public Sub SetSumpDepthSizesTheSumpByDepthBelowTheLowestInvert()
        ' MH2's lowest invert is P2's 97 less half of its 0.6 inner size, 96.7. The sump goes 0.5
        ' below that, to 96.2.
        Dim state As PipeNetworkState = Apply(P1, P2Level, "current structure MH2", "rule SetSumpDepth", "double 142 0.5")
        Assert.Equal(StructureControlSumpType.Depth, Struct("MH2").ControlSumpBy)
        Assert.Equal(96.2, Struct("MH2").SumpElevation, 6)
        Assert.Equal(0.5, state.ParamsDouble.Value("Sump Depth"), 6)
    End Sub

    <Theory>
    <InlineData(0, 97.4, "Maximum drop exceeded")>
    <InlineData(1, 97.5, Nothing)>
    <InlineData(2, 97.6, Nothing)>
    Public Sub StructureDropDropsTheOutflowPipeByTheReferenceMode(mode As Integer, start As Double, text As String)
        ' MH2 is redeclared as a junction, and P1 is the current pipe. The drop is 97.6 less the
        ' placed start.
        Dim state As PipeNetworkState = Apply("structure MH2 JunctionStructure", P1, "pipe P2 MH2 MH3 50 0 97 120 0 96 0.7 0.05 StartToEnd",
            "current structure MH2", "current pipe P1", "layout yes 0", "rule StructureDrop", "double 125 0.1", "long 131 " & mode, "double 133 0.15")
        Assert.Equal(start, Pipe("P2").StartPoint.Z, 6)
        Assert.Equal(start, state.LastPipeElevation, 6)
        ' Drops of 0.2, 0.1 and 0 against the 0.15 limit: only mode 0 exceeds it.
        Assert.Equal(97.6 - start, state.ParamsDouble.Value("Maximum Drop Value"), 6)
        Assert.Equal(text, Message(state, "Maximum Drop Value"))
        ' Layout mode copies the current pipe's size and the drop settings onto the structure.
        Assert.Equal(0.5, Struct("MH2").ParamsDouble.Value("OuterDiameterOrWidth"))
        Assert.Equal(0.1, Struct("MH2").ParamsDouble.Value("Drop Value"))
        Assert.Equal(mode, Struct("MH2").ParamsLong.Value("Drop Reference Location"))
    End Sub

    <Fact>
    Public Sub StructureDropFlagsAStructureThatIsNotAJunction()
        ' The fixture's MH2 is a plain structure, so the rule only records its message and leaves
        ' P2 at 97.
        Dim state As PipeNetworkState = Apply(P1, "pipe P2 MH2 MH3 50 0 97 120 0 96 0.7 0.05 StartToEnd", "current structure MH2", "rule StructureDrop",
            "double 125 0.1", "long 131 1", "double 133 0.15")
        Assert.Equal("Rule applies to junction structures only", Message(state, "Maximum Drop Value"))
        Assert.Equal(97.0, Pipe("P2").StartPoint.Z, 6)
    End Sub

End Class
