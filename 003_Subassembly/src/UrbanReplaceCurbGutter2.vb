' Draws a replacement curb and gutter for a corridor, with a subbase beneath it and a sod strip
' running back to an inside sidewalk edge. The host calls the three Get...Implement overrides to
' register targets, inputs and outputs, then calls DrawImplement at each station. The names
' registered there are the same strings DrawImplement uses to look values up. DrawImplement
' validates its parameters and finds the flange, sidewalk and back-of-curb positions. In Layout
' mode these come from fixed rules; otherwise they come from offset and profile targets, a marked
' point or the existing-ground surface. It then builds ten offset/elevation pairs relative to the
' origin, adds points, links and two closed shapes, and writes the two computed slopes and the
' inputs back into the corridor state.
Option Strict Off
Option Explicit On

Imports System.Math
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime

''' <summary>
''' Mirrors all geometry for Side = 1 by flipping a sign multiplier. Every offset and elevation it
''' builds is relative to the subassembly origin, and the Layout-mode numbers in these comments use
''' the defaults below with the origin at offset 0.
''' </summary>
Public Class UrbanReplaceCurbGutter2
    Inherits SATemplate


    ''' <summary>
    ''' These defaults are used when inputs are registered, and again in DrawImplement when a lookup
    ''' throws or a value is rejected, so drawing always continues with a usable value.
    ''' </summary>
    Private Const SideDefault As Integer = 0
    Private Const FlangePointOffsetDefault As Integer = 10
    Private Const SidewalkPointDefault As String = "none"
    Private Const MarkInsidePointDefault As String = "none"
    Private Const SubbaseDepthDefault As Double = 1.5
    Private Const SubbaseExtDefault As Double = 1.0
    ''' <summary>
    ''' Read only for host versions below 2012, where a value of 1 replaces SubbaseSlope with the
    ''' alignment's cross slope at the station.
    ''' </summary>
    Private Const UseSEDefault As Integer = 1
    ''' <summary>
    ''' Applied per unit of horizontal distance from point 7 under the flange, so -0.02 lowers the
    ''' subbase bottom 0.02 for each unit it runs away from the flange.
    ''' </summary>
    Private Const SubbaseSlopeDefault As Double = -0.02
    Private Const DimensionADefault As Double = 0.58333
    Private Const DimensionBDefault As Double = 1.33333
    Private Const DimensionCDefault As Double = 0.08333
    Private Const DimensionDDefault As Double = 0.5
    Private Const DimensionEDefault = 0.66667
    Private Const DimensionFDefault = 0.5
    Private Const DimensionGDefault = 1.08333
    ''' <summary>
    ''' Used as a divisor, so a face that drops dimG shifts horizontally by dimG/300, for example
    ''' 1.08333/300 ≈ 0.0036.
    ''' </summary>
    Private Const VerticalSlopeDefault = 300
    ''' <summary>
    ''' Used only in Layout mode, where the top of curb is set 0.02 per unit of sidewalk width below
    ''' the sidewalk edge.
    ''' </summary>
    Private Const SodSlopeDefault = 0.02

    '''<summary>
    ''' The following subroutine is optionally available to describe
    ''' the logical names for any shapes, links, or points that are
    ''' set by this subassembly.
    ''' </summary>
    Protected Overrides Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)

        ' Registers the targets DrawImplement reads by these exact names, so a name changed here
        ' without changing its lookup leaves that target Nothing when drawing.
        MyBase.GetLogicalNamesImplement(corridorState)

        With corridorState.ParamsLong

            With .Add("Inside Edge of Sidewalk Alignment", 2)
                .DisplayName = "6990"
            End With

            With .Add("Flange Point", 4)
                .DisplayName = "6991"
            End With

            With .Add("Inside Edge of Sidewalk Profile", 5)
                .DisplayName = "6992"
            End With

            With .Add("Back of Curb Profile", 5)
                .DisplayName = "6993"
            End With

            ' Outside Layout mode, DrawImplement records an error and draws nothing when this
            ' surface is not assigned.
            With .Add("EGTopSurf", 1)
                .DisplayName = "6994"
            End With

        End With

    End Sub


    '''<summary>
    ''' The following subroutine is optional and allows you to describe
    ''' the input parameters that you expect to have defined for this
    ''' subassembly node.  These values will be available to you in the
    ''' Draw method via the corridorState object.
    ''' </summary>
    Protected Overrides Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

        MyBase.GetInputParametersImplement(corridorState)

        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsString As ParamStringCollection = corridorState.ParamsString

        ' DrawImplement treats Side = 1 as the mirrored side and any other value as the default
        ' side.
        paramsLong.Add("Side", SideDefault)
        paramsDouble.Add("FlangePointOffset", FlangePointOffsetDefault)
        paramsString.Add("SidewalkPoint", SidewalkPointDefault)
        paramsString.Add("MarkInsidePoint", MarkInsidePointDefault)
        paramsDouble.Add("SubbaseDepth", SubbaseDepthDefault)
        paramsDouble.Add("SubbaseExt", SubbaseExtDefault)
        paramsDouble.Add("SubbaseSlope", SubbaseSlopeDefault)
        ' A value of 2 keeps the entered SubbaseSlope. In Build mode on newer hosts, 0 takes the
        ' plain left/right cross slope from the alignment and any other value takes the finished
        ' cross slope.
        paramsLong.Add("SubbaseSlopeMethod", 2)
        paramsDouble.Add("DimensionA", DimensionADefault)
        paramsDouble.Add("DimensionB", DimensionBDefault)
        paramsDouble.Add("DimensionC", DimensionCDefault)
        paramsDouble.Add("DimensionD", DimensionDDefault)
        paramsDouble.Add("DimensionE", DimensionEDefault)
        paramsDouble.Add("DimensionF", DimensionFDefault)
        paramsDouble.Add("DimensionG", DimensionGDefault)

    End Sub

    ''' <summary>
    ''' The following subroutine is optional and allows you to describe
    ''' the output parameters that will be available to you for new
    ''' subassembly nodes defined in this corridor.
    ''' </summary>
    Protected Overrides Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)

        ' Registers both outputs with a placeholder of 0; DrawImplement adds them again later with
        ' the slopes it computes.
        MyBase.GetOutputParametersImplement(corridorState)

        With corridorState.ParamsDouble

            'Add SodStripSlope Parameter
            Dim SodStripSlopeParam As IParam = .Add("Sod Strip Slope", 0.0#)
            SodStripSlopeParam.DisplayName = "6980"

            If Not SodStripSlopeParam Is Nothing Then
                SodStripSlopeParam.Access = ParamAccessType.Output
            End If

            'Add GutterSlope Parameter
            Dim GutterSlopeParam As IParam = .Add("Gutter Slope", 0.0#)
            GutterSlopeParam.DisplayName = "6981"

            If Not GutterSlopeParam Is Nothing Then
                GutterSlopeParam.Access = ParamAccessType.Output
            End If

        End With

    End Sub

    '''<summary>
    ''' The following subroutine is where you should describe the
    ''' geometry of the subassembly in your CorridorState.
    '''</summary>
    Protected Overrides Sub DrawImplement(ByVal corridorState As CorridorState)

        ' Used only to open the alignment for reading outside Layout mode.
        Dim tm As TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager

        'Make collections for corresponding params
        Dim paramsLong As ParamLongCollection = corridorState.ParamsLong
        Dim paramsDouble As ParamDoubleCollection = corridorState.ParamsDouble
        Dim paramsString As ParamStringCollection = corridorState.ParamsString
        Dim paramsSurface As ParamSurfaceCollection = corridorState.ParamsSurface
        Dim paramsTarget As ParamElevationTargetCollection = corridorState.ParamsElevationTarget
        Dim paramsOffset As ParamOffsetTargetCollection = corridorState.ParamsOffsetTarget

        'Get Aeccversion
        Dim accVersion As Integer = Utilities.GetVersionInt(corridorState)

        'Get parameters from input template
        Dim side As Long
        ' Each input below follows one pattern: read it, fall back to its default when the lookup
        ' throws, and for checked values record an error and reset to the default when out of
        ' range.
        Try
            side = paramsLong.Value("Side")
        Catch
            side = SideDefault
        End Try
        Dim sideMult As Double = 1.0#

        ' sideMult signs every horizontal step so the same formulas build either side.
        If side = 1 Then
            sideMult = -1.0#
        End If

        Dim flangePointOffset As Double
        Try
            flangePointOffset = paramsDouble.Value("FlangePointOffset")
        Catch
            flangePointOffset = FlangePointOffsetDefault
        End Try
        If flangePointOffset < 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "FlangePointOffset", "UrbanReplaceCurbGutter2")
            flangePointOffset = FlangePointOffsetDefault
        End If
        ' This gives a signed offset, so an entered 10 becomes -10 on Side 1.
        flangePointOffset = Math.Abs(flangePointOffset) * sideMult

        Dim sidewalkPoint As String
        Try
            sidewalkPoint = paramsString.Value("SidewalkPoint")
        Catch
            sidewalkPoint = SidewalkPointDefault
        End Try
        ' Upper-cased so the marked point name is matched whatever case was typed.
        sidewalkPoint = UCase(sidewalkPoint)

        Dim markInsidePoint As String
        Try
            markInsidePoint = paramsString.Value("MarkInsidePoint")
        Catch
            markInsidePoint = MarkInsidePointDefault
        End Try
        ' The default "none" becomes "NONE", which is the value that skips publishing the inside
        ' profile point further down.
        markInsidePoint = UCase(markInsidePoint)

        Dim subbaseDepth As Double
        Try
            subbaseDepth = paramsDouble.Value("SubbaseDepth")
        Catch
            subbaseDepth = SubbaseDepthDefault
        End Try
        If subbaseDepth < 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "SubbaseDepth", "UrbanReplaceCurbGutter2")
            subbaseDepth = SubbaseDepthDefault
        End If

        Dim subbaseExt As Double
        Try
            subbaseExt = paramsDouble.Value("SubbaseExt")
        Catch
            subbaseExt = SubbaseExtDefault
        End Try
        If subbaseExt < 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanZero, "SubbaseExt", "UrbanReplaceCurbGutter2")
            subbaseExt = SubbaseExtDefault
        End If

        ' Assigned only in the pre-2012 branch and saved back only for those versions.
        Dim useSE As Long
        Dim subbaseSlope As Double
        Try
            ' This entered slope can be overwritten below by the alignment's cross slope.
            subbaseSlope = paramsDouble.Value("SubbaseSlope")
        Catch
            subbaseSlope = SubbaseSlopeDefault
        End Try

        Dim dimA As Double
        Dim dimB As Double
        Dim dimC As Double
        Dim dimD As Double
        Dim dimE As Double
        Dim dimF As Double
        Dim dimG As Double

        Dim subbaseSlopeMethod As Long
        Try
            subbaseSlopeMethod = paramsLong.Value("SubbaseSlopeMethod")
        Catch
            subbaseSlopeMethod = 2
        End Try

        Try
            dimA = paramsDouble.Value("DimensionA")
        Catch
            dimA = DimensionADefault
        End Try
        ' Every dimension must be strictly positive. dimB and dimE also set the horizontal gap
        ' between points 6 and 5, which the el(9) interpolation divides by.
        If dimA <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionA", "UrbanReplaceCurbGutter2")
            dimA = DimensionADefault
        End If

        Try
            dimB = paramsDouble.Value("DimensionB")
        Catch
            dimB = DimensionBDefault
        End Try
        If dimB <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionB", "UrbanReplaceCurbGutter2")
            dimB = DimensionBDefault
        End If

        Try
            dimC = paramsDouble.Value("DimensionC")
        Catch
            dimC = DimensionCDefault
        End Try
        If dimC <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionC", "UrbanReplaceCurbGutter2")
            dimC = DimensionCDefault
        End If

        Try
            dimD = paramsDouble.Value("DimensionD")
        Catch
            dimD = DimensionDDefault
        End Try
        If dimD <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionD", "UrbanReplaceCurbGutter2")
            dimD = DimensionDDefault
        End If

        Try
            dimE = paramsDouble.Value("DimensionE")
        Catch
            dimE = DimensionEDefault
        End Try
        If dimE <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionE", "UrbanReplaceCurbGutter2")
            dimE = DimensionEDefault
        End If

        Try
            dimF = paramsDouble.Value("DimensionF")
        Catch
            dimF = DimensionFDefault
        End Try
        If dimF <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionF", "UrbanReplaceCurbGutter2")
            dimF = DimensionFDefault
        End If

        Try
            dimG = paramsDouble.Value("DimensionG")
        Catch
            dimG = DimensionGDefault
        End Try
        If dimG <= 0 Then
            Utilities.RecordError(corridorState, CorridorError.ValueShouldNotBeLessThanOrEqualToZero, "DimensionG", "UrbanReplaceCurbGutter2")
            dimG = DimensionGDefault
        End If

        Dim alignmentId As ObjectId
        Dim alignment As Alignment

        'Calculate origin of subassembly
        Dim origin As New PointInMem
        ' Fills alignmentId and origin. Later values subtract origin.Offset and origin.Elevation
        ' so that every point is stored relative to the origin.
        Utilities.GetAlignmentAndOrigin(corridorState, alignmentId, origin)

        'Make collections for corresponding points, shapes and links
        Dim points As PointCollection = corridorState.Points
        Dim links As LinkCollection = corridorState.Links
        Dim shapes As ShapeCollection = corridorState.Shapes

        ' With no target or marked point found, the sidewalk edge falls on the origin itself.
        Dim sidewalkOffset As Double = 0.0#
        Dim sidewalkElevation As Double = 0.0#
        Dim backOfCurbOffset As Double
        Dim backOfCurbElevation As Double
        Dim backOfCurbElevationEOG As Double
        Dim flangeOffset As Double
        Dim sidewalkWidth As Double

        ' Layout mode reads no alignment, surface or targets. It puts the sidewalk edge at the
        ' origin and derives the back of curb from the flange offset.
        If (corridorState.Mode = CorridorMode.Layout) Then

            sidewalkOffset = 0.0#
            sidewalkElevation = 0.0#
            flangeOffset = flangePointOffset - origin.Offset
            ' With the defaults: flangeOffset = 10, so sidewalkWidth = 10 - 1.33333 - 0.66667 = 8
            ' and backOfCurbOffset = 8.
            sidewalkWidth = Abs(flangeOffset - sidewalkOffset) - dimB - dimE
            backOfCurbOffset = sidewalkOffset + sideMult * sidewalkWidth
            ' This is the top-of-curb elevation used for points 3 and 4: 0 - 0.02 * 8 = -0.16.
            backOfCurbElevationEOG = sidewalkElevation - SodSlopeDefault * sidewalkWidth
            ' The flange sits dimD below the top of curb and dimC above the flowline: -0.16 - 0.5
            ' + 0.08333 = -0.57667.
            backOfCurbElevation = backOfCurbElevationEOG - dimD + dimC
        Else

            alignment = tm.GetObject(alignmentId, OpenMode.ForRead)

            ' Older hosts take superelevation through UseSE; newer ones take it through
            ' SubbaseSlopeMethod, and only while building.
            If accVersion < 2012 Then
                'Get useSE parameter
                Try
                    useSE = paramsLong.Value("UseSE")
                Catch
                    useSE = UseSEDefault
                End Try

                ' Side 1 reads the right-side cross slope and the other side reads the left.
                If useSE = 1 Then
                    Try
                        If side = 1 Then
                            subbaseSlope = alignment.GetCrossSlopeAtStation(origin.Station, AeccRight, True) 'Flip slope for Left side
                        Else
                            subbaseSlope = alignment.GetCrossSlopeAtStation(origin.Station, AeccLeft, True)
                        End If

                    Catch ex As System.Exception
                        'ignore exception; error will be issued when constraint is evaluated
                    End Try
                End If
            Else

                ' No cross slope is read outside Build mode or when the method is 2, so the
                ' entered SubbaseSlope is used.
                If ((corridorState.Mode = CorridorMode.Build) And Not (subbaseSlopeMethod = 2)) Then
                    alignment = tm.GetObject(alignmentId, OpenMode.ForRead, False) 'get non-upgrade open object here
                    Try
                        If side = 1 Then
                            ' Method 0 uses the plain cross slope; every other non-2 value uses
                            ' the finished one.
                            If subbaseSlopeMethod = 0 Then
                                subbaseSlope = alignment.GetCrossSlopeAtStation(origin.Station, AeccRight, True) 'Flip slope for Left side
                            Else
                                subbaseSlope = alignment.GetCrossSlopeAtStation(origin.Station, AeccFinished_Right, True)
                            End If
                        Else
                            If subbaseSlopeMethod = 0 Then
                                subbaseSlope = alignment.GetCrossSlopeAtStation(origin.Station, AeccLeft, True)
                            Else
                                subbaseSlope = alignment.GetCrossSlopeAtStation(origin.Station, AeccFinished_Left, True)
                            End If
                        End If
                    Catch ex As System.Exception
                        'ignore exception; error will be issued when constraint is evaluated
                    End Try

                End If
            End If

            Dim egSurface As ObjectId

            Try
                egSurface = paramsSurface.Value("EGTopSurf")
            Catch
                egSurface = Nothing
            End Try

            ' The surface is required here even when a sidewalk profile target or a marked point
            ' supplies the sidewalk elevation.
            If egSurface = Nothing Then
                Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "EGTopSurf", "UrbanReplaceCurbGutter2")
                Exit Sub
            End If

            'Get back params if any
            Dim targetOffset As Double = 0.0#
            Dim xSidewalkTarget As Double = 0.0#
            Dim ySidewalkTarget As Double = 0.0#
            Dim xFlangeTarget As Double = 0.0#
            Dim yFlangeTarget As Double = 0.0#
            Dim markedpoint As PointInMem = Nothing

            ' The sidewalk offset comes from the alignment target first, then from the marked
            ' point named by SidewalkPoint, and otherwise is 0.
            Dim sidewalkAlignmentTarget As WidthOffsetTarget = Nothing
            Try
                sidewalkAlignmentTarget = paramsOffset.Value("Inside Edge of Sidewalk Alignment")
            Catch
                sidewalkAlignmentTarget = Nothing
            End Try

            If Not sidewalkAlignmentTarget Is Nothing Then
                ' On success, targetOffset holds the target's offset from this alignment at the
                ' current station. It is made relative to the origin below. A failure only records
                ' a warning and leaves the sidewalk edge at the origin.
                If Not Utilities.CalcAlignmentOffsetToThisAlignment(alignmentId, corridorState.CurrentStation, sidewalkAlignmentTarget, Utilities.GetSide(CInt(side)), targetOffset, xSidewalkTarget, ySidewalkTarget) Then
                    Utilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Inside Edge of Sidewalk Alignment", "UrbanReplaceCurbGutter2")
                    sidewalkOffset = 0.0#
                Else
                    sidewalkOffset = targetOffset - origin.Offset
                End If
            Else
                Try
                    markedpoint = Utilities.GetMarkedPoint(sidewalkPoint, corridorState)
                Catch
                    markedpoint = Nothing
                End Try
                If Not markedpoint Is Nothing Then

                    Dim stationAtMarkedPoint As Double
                    Dim offsetAtMarkedPoint As Double

                    Try
                        ' Projects the marked point onto this alignment. If the call throws,
                        ' offsetAtMarkedPoint stays 0 and sidewalkOffset becomes -origin.Offset.
                        Call alignment.StationOffset(markedpoint.Station, markedpoint.Offset, stationAtMarkedPoint, offsetAtMarkedPoint)
                    Catch
                    End Try

                    Dim markedElevation As Double = markedpoint.Elevation
                    sidewalkOffset = offsetAtMarkedPoint - origin.Offset
                    ' The marked point's elevation stands unless a sidewalk profile target
                    ' overrides it below.
                    sidewalkElevation = markedElevation - origin.Elevation
                Else
                    sidewalkOffset = 0.0#
                End If
            End If

            ' The sidewalk elevation comes from the profile target first, then from the marked
            ' point, then from the existing ground at the sidewalk offset.
            Dim sidewalkProfileTarget As SlopeElevationTarget = Nothing
            Try
                sidewalkProfileTarget = paramsTarget.Value("Inside Edge of Sidewalk Profile")
            Catch
                sidewalkProfileTarget = Nothing
            End Try

            If Not sidewalkProfileTarget Is Nothing Then
                Try
                    ' If GetElevation throws, only a warning is recorded and sidewalkElevation
                    ' keeps its earlier value, either the marked point's elevation or 0.
                    sidewalkElevation = sidewalkProfileTarget.GetElevation(alignmentId, origin.Station, Utilities.GetSide(CInt(side))) - origin.Elevation
                Catch
                    Utilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Inside Edge of Sidewalk Profile", "UrbanReplaceCurbGutter2")
                End Try
            Else
                ' The surface was already required above, so in practice this branch turns on
                ' whether a marked point was found.
                If (egSurface <> Nothing) And (markedpoint Is Nothing) Then
                    Dim egSurfaceElevationSW As Double
                    Try
                        ' Samples the surface at the absolute offset sidewalkOffset +
                        ' origin.Offset. If the call throws, the elevation stays 0 and the result
                        ' is -origin.Elevation.
                        Utilities.CalcElevationOnSurface(egSurface, alignmentId, corridorState.CurrentStation, sidewalkOffset + origin.Offset, egSurfaceElevationSW)
                    Catch
                    End Try
                    sidewalkElevation = egSurfaceElevationSW - origin.Elevation
                Else
                    If markedpoint Is Nothing Then
                        Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "EGTopSurf", "UrbanReplaceCurbGutter2")
                        Exit Sub
                    End If
                End If

            End If

            ' The flange offset comes from the Flange Point target when one resolves; otherwise,
            ' or after a warning, it comes from FlangePointOffset.
            Dim flangeOffsetTarget As WidthOffsetTarget = Nothing
            Try
                flangeOffsetTarget = paramsOffset.Value("Flange Point")
            Catch
                flangeOffsetTarget = Nothing
            End Try

            If Not flangeOffsetTarget Is Nothing Then
                ' targetOffset is reused from the sidewalk lookup and is only trusted when this
                ' call returns True.
                If Not Utilities.CalcAlignmentOffsetToThisAlignment(alignmentId, corridorState.CurrentStation, flangeOffsetTarget, Utilities.GetSide(CInt(side)), targetOffset, xFlangeTarget, yFlangeTarget) Then
                    Utilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Flange Point", "UrbanReplaceCurbGutter2")
                    flangeOffset = flangePointOffset - origin.Offset
                Else
                    flangeOffset = targetOffset - origin.Offset
                End If
            Else
                flangeOffset = flangePointOffset - origin.Offset
            End If

            ' This equals os(4) built below, for example 10 - (1.33333 + 0.66667) = 8 with the
            ' defaults.
            backOfCurbOffset = flangeOffset - (sideMult * (dimB + dimE))
            Dim backOfCurbProfileTarget As SlopeElevationTarget = Nothing
            Try
                backOfCurbProfileTarget = paramsTarget.Value("Back of Curb Profile")
            Catch
                backOfCurbProfileTarget = Nothing
            End Try

            ' A missing back-of-curb profile stops drawing with an error. A profile that fails to
            ' evaluate only warns, leaving the top of curb at the origin's elevation (relative 0).
            If Not backOfCurbProfileTarget Is Nothing Then
                Try
                    backOfCurbElevationEOG = backOfCurbProfileTarget.GetElevation(alignmentId, origin.Station, Utilities.GetSide(CInt(side))) - origin.Elevation
                Catch
                    Utilities.RecordWarning(corridorState, CorridorError.LogicalNameNotFound, "Back of Curb Profile", "UrbanReplaceCurbGutter2")
                End Try
            Else
                Utilities.RecordError(corridorState, CorridorError.LogicalNameNotFound, "Back of Curb Profile", "UrbanReplaceCurbGutter2")
                Exit Sub
            End If

            ' Same rule as in Layout mode: the flange is dimD below the top of curb plus dimC.
            backOfCurbElevation = backOfCurbElevationEOG + dimC - dimD

            ' Publishes a point named by MarkInsidePoint at the flange location, so another
            ' subassembly can look it up by that name.
            If markInsidePoint <> "NONE" Then
                Dim pointParams As ParamPointCollection = corridorState.ParamsPoint
                Dim insideProfilePoint As ParamPoint = Nothing
                Try
                    insideProfilePoint = pointParams.Add(markInsidePoint)
                Catch
                End Try

                Dim mpCalcStation As Double
                Dim mpCalcOffset As Double

                Try
                    ' Turns the station and the absolute flange offset into the location the
                    ' alignment reports for them; if the call throws, both values stay 0.
                    Call alignment.PointLocation(origin.Station, flangeOffset + origin.Offset, mpCalcStation, mpCalcOffset)
                Catch
                End Try

                ' Converts the relative flange elevation back to an absolute one.
                Dim mpCalcElevation As Double = origin.Elevation + backOfCurbElevation

                Call insideProfilePoint.SetPoint(mpCalcStation, mpCalcOffset, mpCalcElevation)
            End If

        End If

        ''''''''''''''''''''''''''''''
        '=============================
        'Instantiate Offset and Elev
        '=============================
        ''''''''''''''''''''''''''''''
        Dim os(10) As Double
        ' Index 0 is unused. Points 1 to 4 trace the curb top from flange to back of curb, 5 to 9
        ' the curb bottom and subbase, and 10 the sidewalk edge.
        Dim el(10) As Double

        os(1) = flangeOffset
        el(1) = backOfCurbElevation

        ' The flowline is dimB in from the flange and dimC lower, so with the defaults it sits at
        ' (8.66667, -0.66).
        os(2) = os(1) - (sideMult * dimB)
        el(2) = el(1) - dimC

        ' Point 3 is dimD above the flowline and dimF short of point 4, which makes dimF the curb
        ' top width: (8.5, -0.16) with the defaults.
        os(3) = os(2) - (sideMult * (dimE - dimF))
        el(3) = el(2) + dimD

        os(4) = os(2) - (sideMult * dimE)
        el(4) = el(3)


        ' With no subbase extension, point 5 shifts dimG/300 back toward the flange, giving the
        ' back face a slight batter; otherwise that face is vertical.
        If subbaseExt = 0 Then
            os(5) = os(4) + sideMult * dimG / VerticalSlopeDefault
        Else
            os(5) = os(4)
        End If

        ' Point 5 is dimG below the back of curb, point 6 is dimA below the flange, and point 7 is
        ' subbaseDepth below the flange. With the defaults: el(5) = -1.24333, el(6) = -1.16, el(7)
        ' = -2.07667.
        el(5) = el(4) - dimG
        os(6) = os(1)
        el(6) = el(1) - dimA
        os(7) = os(1)
        el(7) = el(1) - subbaseDepth
        ' Point 9 continues the curb bottom line from 6 through 5 for subbaseExt more, by linear
        ' interpolation. With the defaults: os(9) = 7 and el(9) = -1.16 + (-3)(-0.08333)/(-2) =
        ' -1.285. With subbaseExt = 0 it coincides with point 5.
        os(9) = os(5) - (sideMult * subbaseExt)
        el(9) = el(6) + (os(9) - os(6)) * (el(5) - el(6)) / (os(5) - os(6))
        ' First taken below point 9, then below point 8 once its offset is known.
        el(8) = el(7) + Abs(os(9) - os(7)) * subbaseSlope
        ' With the defaults, el(8) is first -2.13667. Then os(8) = 7 + (-1.285 + 2.13667)/300 ≈
        ' 7.0028, and the recomputed el(8) ≈ -2.1366.
        os(8) = os(9) + sideMult * (el(9) - el(8)) / VerticalSlopeDefault
        el(8) = el(7) + Abs(os(8) - os(7)) * subbaseSlope

        ' The sidewalk edge comes from the Layout rule or from the targets and fallbacks resolved
        ' above.
        os(10) = sidewalkOffset
        el(10) = sidewalkElevation

        ''''''''''''''''''''''''''''''''''''''''
        'Instantiate Feature Line Points
        ''''''''''''''''''''''''''''''''''''''''

        Dim pnts(10) As Point
        ' Only the four curb-top points get point codes; the other points are carried only by
        ' links and shapes.
        pnts(1) = points.Add(os(1), el(1), CodesSpecific.Codes.Flange.Code)
        pnts(2) = points.Add(os(2), el(2), CodesSpecific.Codes.Flowline_Gutter.Code)
        pnts(3) = points.Add(os(3), el(3), CodesSpecific.Codes.TopCurb.Code)
        pnts(4) = points.Add(os(4), el(4), CodesSpecific.Codes.BackCurb.Code)
        pnts(5) = points.Add(os(5), el(5), "")
        pnts(6) = points.Add(os(6), el(6), "")
        pnts(7) = points.Add(os(7), el(7), "")
        pnts(8) = points.Add(os(8), el(8), "")
        pnts(9) = points.Add(os(9), el(9), "")
        pnts(10) = points.Add(os(10), el(10), "")

        ''''''''''''''''''''''''''''''''''''''''
        'Instantiate Links
        ''''''''''''''''''''''''''''''''''''''''
        Dim lPoints(1) As Point
        Dim lEdges(6) As Link


        ' The curb ring runs 1→2→3→4→5→6→1. The first three links also carry the Top code, for the
        ' finished surface.
        lPoints(0) = pnts(1)
        lPoints(1) = pnts(2)
        lEdges(1) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)
        lEdges(1).Codes.TryAdd(CodesSpecific.Codes.Top.Code)

        lPoints(0) = pnts(2)
        lPoints(1) = pnts(3)
        lEdges(2) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)
        lEdges(2).Codes.TryAdd(CodesSpecific.Codes.Top.Code)

        lPoints(0) = pnts(3)
        lPoints(1) = pnts(4)
        lEdges(3) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)
        lEdges(3).Codes.TryAdd(CodesSpecific.Codes.Top.Code)

        lPoints(0) = pnts(4)
        lPoints(1) = pnts(5)
        lEdges(4) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)
        ' When subbaseExt is 0, point 9 coincides with point 5, so the back face joins the Datum
        ' chain 5→9→8→7.
        If subbaseExt = 0 Then
            lEdges(4).Codes.TryAdd(CodesSpecific.Codes.Datum.Code)
        End If

        lPoints(0) = pnts(5)
        lPoints(1) = pnts(6)
        lEdges(5) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)

        lPoints(0) = pnts(6)
        lPoints(1) = pnts(1)
        lEdges(6) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)

        Dim curbEdges(6) As Link
        ' Copies the six curb links into a zero-based array, in ring order, for shapes.Add.
        For i = 0 To 5
            curbEdges(i) = lEdges(i + 1)
        Next
        shapes.Add(curbEdges, CodesSpecific.Codes.Curb.Code)

        ' The subbase ring runs 6→5→9→8→7→6. Its bottom, 9→8→7, is coded Datum, and 8→7 is also
        ' coded SubBase.
        Dim vLinks(5) As Link

        lPoints(0) = pnts(6)
        lPoints(1) = pnts(5)
        vLinks(1) = links.Add(lPoints, CodesSpecific.Codes.Curb.Code)

        lPoints(0) = pnts(5)
        lPoints(1) = pnts(9)
        ' The 5→9 link is Datum only when it is the exposed underside left by no extension.
        If subbaseExt = 0 Then
            vLinks(2) = links.Add(lPoints, CodesSpecific.Codes.Datum.Code)
        Else
            vLinks(2) = links.Add(lPoints, "")
        End If

        lPoints(0) = pnts(9)
        lPoints(1) = pnts(8)
        vLinks(3) = links.Add(lPoints, CodesSpecific.Codes.Datum.Code)

        lPoints(0) = pnts(8)
        lPoints(1) = pnts(7)
        vLinks(4) = links.Add(lPoints, CodesSpecific.Codes.Datum.Code)
        vLinks(4).Codes.TryAdd(CodesSpecific.Codes.SubBase.Code)

        lPoints(0) = pnts(7)
        lPoints(1) = pnts(6)
        vLinks(5) = links.Add(lPoints, "")


        'move the edges over one spot so shape call is cleaner
        Dim vArray(5) As Link
        ' Shifts the five subbase links to zero-based positions, in ring order.
        For i = 0 To 4
            vArray(i) = vLinks(i + 1)
        Next
        shapes.Add(vArray, CodesSpecific.Codes.SubBase.Code)

        'Sod strip edge
        Dim sodStrip As Link
        ' The sod strip links the back of curb to the sidewalk edge. A failure to add its extra
        ' codes is ignored so the link is still drawn.
        lPoints(0) = pnts(4)
        lPoints(1) = pnts(10)
        sodStrip = links.Add(lPoints, CodesSpecific.Codes.Top.Code)
        Try
            sodStrip.Codes.TryAdd(CodesSpecific.Codes.Datum.Code)
        Catch
        End Try
        Try
            sodStrip.Codes.TryAdd(CodesSpecific.Codes.Sod.Code)
        Catch
        End Try

        ''''''''''''''''''''''''''''''''''''''''
        'Add Parameter
        ''''''''''''''''''''''''''''''''''''''''
        'Add Sod Strip Slope Parameter
        Dim sodstripSlope As Double = sideMult * (backOfCurbElevationEOG - sidewalkElevation) / (backOfCurbOffset - sidewalkOffset)
        ' This reduces to dimC/dimB on either side, for example 0.08333/1.33333 = 0.0625.
        Dim gutterSlope As Double = sideMult * (backOfCurbElevation - el(2)) / (flangeOffset - os(2))

        ' Re-adds the outputs registered earlier, this time with the computed values and
        ' slope-direction type info.
        Dim nSlopeParam As ParamDouble = paramsDouble.Add("Sod Strip Slope", sodstripSlope)
        If Not nSlopeParam Is Nothing Then
            nSlopeParam.DisplayName = "6980"
            nSlopeParam.Access = ParamAccessType.Output
            nSlopeParam.TypeInfo = TYPEINFO_SLOPEDIRECTION
        End If

        nSlopeParam = paramsDouble.Add("Gutter Slope", gutterSlope)
        If Not nSlopeParam Is Nothing Then
            nSlopeParam.DisplayName = "6981"
            nSlopeParam.Access = ParamAccessType.Output
            nSlopeParam.TypeInfo = TYPEINFO_SLOPEDIRECTION
        End If

        Utilities.SetSEAORUnsupportedTag(corridorState)

        'Set return values as properties for them to be persistent in the object
        paramsLong.Add("Side", CInt(side))
        ' This stores the entered flange offset, unsigned, as the next draw reads it.
        paramsDouble.Add("FlangePointOffset", Abs(flangePointOffset))
        paramsString.Add("SidewalkPoint", sidewalkPoint)
        paramsString.Add("MarkInsidePoint", markInsidePoint)
        paramsDouble.Add("SubbaseDepth", subbaseDepth)
        paramsDouble.Add("SubbaseExt", subbaseExt)
        If accVersion < 2012 Then
            paramsLong.Add("UseSE", CInt(useSE))
        End If
        ' The saved value is the slope actually drawn, which may be the alignment's cross slope
        ' rather than the entered one.
        paramsDouble.Add("SubbaseSlope", subbaseSlope)
        paramsDouble.Add("DimensionA", dimA)
        paramsDouble.Add("DimensionB", dimB)
        paramsDouble.Add("DimensionC", dimC)
        paramsDouble.Add("DimensionD", dimD)
        paramsDouble.Add("DimensionE", dimE)
        paramsDouble.Add("DimensionF", dimF)
        paramsDouble.Add("DimensionG", dimG)


    End Sub

End Class
