' Each test runs the example's host part on input lines, as the host program calls the class.
Public Class CurbTests

    ''' <summary>
    ''' Every test starts from these lines; the tests that need layout append "mode Layout" after
    ''' "mode Build" and expect the later line to take effect.
    ''' </summary>
    Private Shared ReadOnly Corridor As String() = {"subassembly UrbanReplaceCurbGutter2", "mode Build", "release 2013", "alignment Baseline 0 0 0 0 1000", "origin 100 0 100"}
    ''' <summary>
    ''' Leaving this line out is how MissingSurfaceOrBackOfCurbProfileIsRecordedAndNothingIsDrawn
    ''' gets its EGTopSurf record.
    ''' </summary>
    Private Const Ground As String = "surface 100.5 0 0 EGTopSurf"
    ''' <summary>
    ''' A flat profile at 100.2 from station 0 to 1000, so the origin at station 100 sees 100.2.
    ''' </summary>
    Private Const BackOfCurb As String = "elevationtarget 0:100.2,1000:100.2 Back of Curb Profile"

    ''' <summary>
    ''' The test's own lines follow the shared ones, so they come after the defaults they replace.
    ''' </summary>
    Private Shared Function Run(ByVal ParamArray lines As String()) As CorridorState
        Return Host.Run(Corridor.Concat(lines).ToArray())
    End Function

    <Fact>
    Public Sub DeclaresLogicalNamesInputsAndOutputs()
        ' Layout mode runs without surfaces or targets, so these are the declared defaults and
        ' types.
        Dim state As CorridorState = Run("mode Layout")
        Assert.Equal(2, state.ParamsLong.Value("Inside Edge of Sidewalk Alignment"))
        Assert.Equal(5, state.ParamsLong.Value("Inside Edge of Sidewalk Profile"))
        Assert.Equal(1, state.ParamsLong.Value("EGTopSurf"))
        Assert.Equal(2, state.ParamsLong.Value("SubbaseSlopeMethod"))
        Assert.Equal("NONE", state.ParamsString.Value("SidewalkPoint"))
        Assert.Equal(1.08333, state.ParamsDouble.Value("DimensionG"))
        Assert.Equal(TypeInfoDouble.SlopeDirection, state.ParamsDouble.Items.Single(Function(p) p.Name = "Gutter Slope").TypeInfo)
    End Sub

    <Fact>
    Public Sub LayoutDrawsCurbGutterAndSubbase()
        Dim state As CorridorState = Run("mode Layout")
        Assert.Equal(10, state.Points.Count)
        Assert.Equal(12, state.Links.Count)
        Assert.Equal(2, state.Shapes.Count)
        ' Point 0 sits at the default flange point offset of 10.
        Assert.Equal(10.0, state.Points(0).Offset, 6)
        Assert.Equal(8.0, state.Points(3).Offset, 6)
        Assert.Equal(-0.57667, state.Points(0).Elevation, 6)
        Assert.Equal("Top,Datum,Sod", state.Links(11).Codes.ToString())
        Assert.Equal(-0.02, Output(state, "Sod Strip Slope"), 6)
        Assert.Equal(0.0625, Output(state, "Gutter Slope"), 4)
        ' On the left, off the alignment, the entered offset is kept for the next draw.
        state = Run("mode Layout", "long 1 Side", "origin 100 2 100")
        ' With the origin at offset 2 on the left, point 0 moves from 10 to −12, mirrored and
        ' shifted by the origin's 2.
        Assert.Equal(-12.0, state.Points(0).Offset, 6)
        Assert.Equal(10.0, state.ParamsDouble.Value("FlangePointOffset"))
    End Sub

    <Fact>
    Public Sub CorridorPlacesTheSidewalkEdgeByItsAlignmentAndTheSurfaceAndMarksTheInsidePoint()
        Dim state As CorridorState = Run(Ground, BackOfCurb, "alignment Sidewalk 0 -2 0 0 1000", "offsettarget Sidewalk Inside Edge of Sidewalk Alignment",
            "string FlangeTop MarkInsidePoint")
        ' The sidewalk alignment 2 from the baseline gives offset 2, and the surface at 100.5
        ' minus the origin elevation 100 gives elevation 0.5.
        Assert.Equal(2.0, state.Points(9).Offset, 6)
        Assert.Equal(0.5, state.Points(9).Elevation, 6)
        Assert.Equal(10.0, state.Points(0).Offset, 6)
        Assert.Equal(-0.05, Output(state, "Sod Strip Slope"), 6)
        ' The point is marked as FlangeTop but looked up as "FLANGETOP", so this lookup ignores
        ' case.
        Dim mark As PointInMem = state.ParamsPoint.Value("FLANGETOP")
        Assert.Equal(-10.0, mark.Offset, 6)
        ' The mark is absolute: back of curb 100.2 plus 0.08333 minus 0.5, which is 99.78333.
        Assert.Equal(100.2 + 0.08333 - 0.5, mark.Elevation, 6)
    End Sub

    <Fact>
    Public Sub CorridorTakesTheSidewalkEdgeFromAMarkedPointAndItsProfileAndTheFlangeFromItsTarget()
        ' The mark SW at offset −3 and elevation 100.6 is chosen through the lower-case "sw",
        ' giving point 9 offset 3 and elevation 0.6 above the origin; the Flange alignment at −12
        ' moves point 0 to offset 12.
        Dim state As CorridorState = Run(Ground, BackOfCurb, "mark 100 -3 100.6 SW", "string sw SidewalkPoint", "alignment Flange 0 -12 0 0 1000", "offsettarget Flange Flange Point")
        Assert.Equal(3.0, state.Points(9).Offset, 6)
        Assert.Equal(0.6, state.Points(9).Elevation, 6)
        Assert.Equal(12.0, state.Points(0).Offset, 6)
        ' Without a marked point, the inside edge profile at 100.4 sets point 9 to 0.4 above the
        ' origin elevation of 100.
        state = Run(Ground, BackOfCurb, "elevationtarget 0:100.4,1000:100.4 Inside Edge of Sidewalk Profile")
        Assert.Equal(0.4, state.Points(9).Elevation, 6)
    End Sub

    <Theory>
    <InlineData(2011, 1, -0.04)>
    <InlineData(2013, 0, -0.04)>
    <InlineData(2013, 1, -0.03)>
    <InlineData(2013, 2, -0.02)>
    Public Sub CorridorTakesTheSubbaseSlopeFromSuperelevationByReleaseAndMethod(release As Integer, method As Integer, slope As Double)
        ' Release 2011 takes the lane's −0.04 whatever the method; in 2013 method 0 takes the
        ' lane's −0.04, method 1 the shoulder's −0.03, and method 2 neither value.
        Dim state As CorridorState = Run(Ground, BackOfCurb, "release " & release, "long " & method & " SubbaseSlopeMethod",
            "superelevation Baseline LeftOutLaneCrossSlope 0 -0.04", "superelevation Baseline LeftOutShoulderCrossSlope 0 -0.03")
        Assert.Equal(slope, state.ParamsDouble.Value("SubbaseSlope"), 6)
        ' UseSE is declared only for releases before 2012.
        Assert.Equal(release < 2012, state.ParamsLong.Contains("UseSE"))
    End Sub

    <Fact>
    Public Sub MissingSurfaceOrBackOfCurbProfileIsRecordedAndNothingIsDrawn()
        ' Each missing input gives exactly one record, and no point is drawn.
        Dim state As CorridorState = Run(BackOfCurb)
        Assert.Equal("EGTopSurf", state.Records.Single().Name)
        Assert.Empty(state.Points)
        state = Run(Ground)
        Assert.Equal("Back of Curb Profile", state.Records.Single().Name)
        Assert.Equal(CorridorError.LogicalNameNotFound, state.Records.Single().Error)
        Assert.Empty(state.Points)
    End Sub

    <Fact>
    Public Sub BadDimensionsAreRecordedAndReplacedByTheirDefaults()
        Dim state As CorridorState = Run("mode Layout", "double 0 DimensionB", "double -1 SubbaseDepth", "double -4 FlangePointOffset")
        ' The records come in the order FlangePointOffset, SubbaseDepth, DimensionB rather than in
        ' input order, so Records(2) is the zero DimensionB.
        Assert.Equal({"FlangePointOffset", "SubbaseDepth", "DimensionB"}, state.Records.Select(Function(r) r.Name))
        Assert.Equal(CorridorError.ValueShouldNotBeLessThanOrEqualToZero, state.Records(2).Error)
        Assert.Equal(1.33333, state.ParamsDouble.Value("DimensionB"))
        ' The −4 flange offset is replaced by its default, which leaves point 0 at 10.
        Assert.Equal(10.0, state.Points(0).Offset, 6)
    End Sub

End Class
