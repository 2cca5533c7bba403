<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test runs the example's host part on input lines, as the host program calls the class.
Public Class LaneTests

    ''' <summary>
    ''' The origin sits at offset 1 and elevation 100, and station 100 lies between the
    ''' superelevation stations used below.
    ''' </summary>
    Private Shared ReadOnly Corridor As String() = {"subassembly LaneOutsideSuperLayerVaryingWidth", "mode Build", "release 2013",
        "alignment Baseline 0 0 0 0 1000", "origin 100 1 100"}

    Private Shared Function Run(ByVal ParamArray lines As String()) As CorridorState
        Return Host.Run(Corridor.Concat(lines).ToArray())
    End Function

    <Fact>
    Public Sub DeclaresLogicalNamesInputsAndOutputs()
        Dim state As CorridorState = Run("mode Layout")
        Assert.Equal(4, state.ParamsLong.Value("LaneWidth"))
        Assert.Equal(5, state.ParamsLong.Value("Outside Elevation"))
        Assert.Equal("SUBBASE", state.ParamsString.Value("Pave6Name"))
        Assert.Equal(0.083, state.ParamsDouble.Value("Pave10Depth"))
        Assert.Equal(0, state.ParamsLong.Value("Pave10WidthSpecification"))
        ' In layout mode the outputs report the default width of 12 and the default slope of
        ' −0.02.
        Assert.Equal(12.0, Output(state, "Lane Width"))
        Assert.Equal(-0.02, Output(state, "Lane Slope"))
    End Sub

    <Theory>
    <InlineData(0, -1.0, -0.146, 14.0, -0.446)>
    <InlineData(1, 0.0, -0.166, 12.0, -0.406)>
    <InlineData(2, -2.0, -0.126, 15.0, -0.466)>
    <InlineData(3, -2.0, -0.126, 14.0, -0.446)>
    Public Sub LayoutDrawsTenLayersWithTheWidthSpecificationOfEachLayer(spec As Integer, insideOffset As Double, insideElevation As Double, outsideOffset As Double, outsideElevation As Double)
        ' Layer 2 uses specification 2 with its extensions of 1 and 2, and layer 3 receives each
        ' specification from 0 to 3 with extensions of 1 on both sides.
        Dim state As CorridorState = Run("mode Layout", "long 2 Pave2WidthSpecification", "double 1 Pave2InsideExtendedWidth", "double 2 Pave2OutsideExtendedWidth",
            "long " & spec & " Pave3WidthSpecification", "double 1 Pave3InsideExtendedWidth", "double 1 Pave3OutsideExtendedWidth")
        ' Ten layers, each of 4 points, 4 links and 1 shape.
        Assert.Equal(40, state.Points.Count)
        Assert.Equal(40, state.Links.Count)
        Assert.Equal(10, state.Shapes.Count)
        ' Layer 2 is widened 1 inside and 2 outside along the slope, layer 3 follows its specification.
        Assert.Equal(-1.0, state.Points(2).Offset, 6)
        Assert.Equal(14.0, state.Points(3).Offset, 6)
        Assert.Equal(insideOffset, state.Points(4).Offset, 6)
        ' For specification 1 the layer keeps offsets 0 and 12, and its elevation falls 12 × 0.02
        ' = 0.24, from −0.166 to −0.406; each offset 1 inside raises it by 0.02.
        Assert.Equal(insideElevation, state.Points(4).Elevation, 6)
        Assert.Equal(outsideOffset, state.Points(5).Offset, 6)
        Assert.Equal(outsideElevation, state.Points(5).Elevation, 6)
        Assert.Equal("ETW", state.Points(0).Codes.ToString())
        Assert.Equal("Datum", state.Links(39).Codes.ToString())
    End Sub

    <Fact>
    Public Sub LayoutAddsCrownCodesAndMirrorsTheLeftSide()
        ' On the left with a width of 10 and a slope of −0.03, point 1 sits at offset −10 and
        ' elevation 10 × −0.03 = −0.3.
        Dim state As CorridorState = Run("mode Layout", "long 1 CrownPointonInside", "long 1 Side", "double 10 LaneWidth", "double -0.03 DefaultSlope")
        Assert.Equal("ETW,Crown", state.Points(0).Codes.ToString())
        Assert.Equal("ETWSub,CrownSub", state.Points(9).Codes.ToString())
        Assert.Equal(-10.0, state.Points(1).Offset, 6)
        Assert.Equal(-0.3, state.Points(1).Elevation, 6)
        Assert.Equal(10.0, Output(state, "Lane Width"))
        Assert.Equal(-0.03, Output(state, "Lane Slope"))
    End Sub

    <Fact>
    Public Sub CorridorTakesTheWidthFromItsTargetAndTheSlopeFromSuperelevation()
        ' The Edge alignment 13 from the baseline, less the origin's offset of 1, gives a width of
        ' 12; at station 100, halfway between −0.02 at 0 and −0.04 at 200, the slope is −0.03, and
        ' 12 × −0.03 gives −0.36.
        Dim state As CorridorState = Run("alignment Edge 0 -13 0 0 1000", "offsettarget Edge LaneWidth",
            "superelevation Baseline RightOutLaneCrossSlope 0 -0.02", "superelevation Baseline RightOutLaneCrossSlope 200 -0.04")
        Assert.Equal(12.0, Output(state, "Lane Width"), 6)
        Assert.Equal(-0.03, Output(state, "Lane Slope"), 6)
        Assert.Equal(-0.36, state.Points(1).Elevation, 6)
        ' Taking the slope from superelevation sets the axis of rotation to the segment that was
        ' read.
        Assert.True(state.AxisOfRotationSet)
        Assert.Equal(SuperelevationCrossSegmentType.RightOutLaneCrossSlope, state.AxisOfRotationSegment)
        Assert.Empty(state.Records)
    End Sub

    <Fact>
    Public Sub CorridorTakesTheSlopeFromTheOutsideElevationTarget()
        ' The outside target at 100.3 against the origin at 100 over a width of 12 gives 0.3 / 12
        ' = 0.025, replacing the superelevation slope and leaving the axis unset.
        Dim state As CorridorState = Run("superelevation Baseline RightOutLaneCrossSlope 0 -0.02", "elevationtarget 0:100.3,1000:100.3 Outside Elevation")
        Assert.Equal(0.025, Output(state, "Lane Slope"), 6)
        Assert.False(state.AxisOfRotationSet)
    End Sub

    <Fact>
    Public Sub CorridorRecordsAWidthTargetOnTheWrongSideOrNotFound()
        ' An edge at +5 is on the wrong side for this lane, which gives an error rather than a
        ' warning and draws nothing.
        Dim state As CorridorState = Run("alignment Edge 0 5 0 0 1000", "offsettarget Edge LaneWidth")
        Assert.Equal(CorridorError.PointOutsideOfGeometryTarget, state.Records.Single().Error)
        Assert.False(state.Records.Single().IsWarning)
        Assert.Empty(state.Points)
        ' The Edge alignment ends at station 50, before the origin at 100, so only a warning is
        ' recorded and the entered width of 11 is used.
        state = Run("alignment Edge 0 -13 0 0 50", "offsettarget Edge LaneWidth", "double 11 LaneWidth")
        Assert.True(state.Records.Single().IsWarning)
        Assert.Equal("Lane Width", state.Records.Single().Name)
        Assert.Equal(11.0, Output(state, "Lane Width"))
    End Sub

    <Fact>
    Public Sub NegativeParametersAreRecordedAndReplacedByTheirDefaults()
        ' Each negative value gives a NegativeParameter record, in input order, and is replaced by
        ' its default, so Pave1Depth's 0.083 puts point 2 at −0.083.
        Dim state As CorridorState = Run("mode Layout", "double -5 LaneWidth", "double -1 Pave1Depth", "double -2 Pave10OutsideExtendedWidth")
        Assert.Equal({"LaneWidth", "Pave1Depth", "Pave10OutsideExtendedWidth"}, state.Records.Select(Function(r) r.Name))
        Assert.All(state.Records, Sub(r) Assert.Equal(CorridorError.NegativeParameter, r.Error))
        Assert.Equal(12.0, Output(state, "Lane Width"))
        Assert.Equal(-0.083, state.Points(2).Elevation, 6)
        Assert.Equal(0.083, state.ParamsDouble.Value("Pave1Depth"))
    End Sub

End Class
