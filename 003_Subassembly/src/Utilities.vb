Imports Autodesk.Civil
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Shared helpers of the subassemblies: the host's release, errors and warnings, the origin,
''' offset and elevation targets, marked points and surfaces.
''' </summary>
Public Class Utilities

    ''' <summary>
    ''' The constructor is private and every member is Shared, so the class is used only through its
    ''' type name and never instantiated.
    ''' </summary>
    Private Sub New()

    End Sub
    '------------------------------------------------------------------------------ 
    Public Shared Function GetVersion(ByVal corridorState As CorridorState) As String
        ' The integer release is concatenated after the letter, so release 2013 gives "R2013".
        Return "R" & corridorState.Release
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function GetVersionInt(ByVal corridorState As CorridorState) As Integer
        ' Returns the same release without the prefix, for callers that compare releases as
        ' numbers rather than as the string GetVersion builds.
        Return corridorState.Release
    End Function
    '------------------------------------------------------------------------------ 
    ' Recorded on the state, never thrown.
    Public Shared Sub RecordError(ByVal corridorState As CorridorState, ByVal [error] As CorridorError, ByVal name As String, ByVal source As String)
        ' The False flag makes this an error; RecordWarning passes True for an otherwise identical
        ' record, which is what a record's IsWarning reports.
        corridorState.RecordError([error], False, name, source)
    End Sub
    '------------------------------------------------------------------------------ 
    Public Shared Sub RecordWarning(ByVal corridorState As CorridorState, ByVal [error] As CorridorError, ByVal name As String, ByVal source As String)
        corridorState.RecordError([error], True, name, source)
    End Sub
    '------------------------------------------------------------------------------ 
    ' The baseline alignment and the origin's station, offset and elevation, in layout mode too.
    Public Shared Sub GetAlignmentAndOrigin(ByVal corridorState As CorridorState, ByRef alignmentId As ObjectId, ByVal origin As PointInMem)
        ' The alignment comes back through ByRef, while origin is filled in place, so the caller
        ' must pass an existing PointInMem.
        alignmentId = corridorState.CurrentAlignmentId
        origin.Station = corridorState.CurrentStation
        origin.Offset = corridorState.CurrentOffset
        origin.Elevation = corridorState.CurrentElevation
    End Sub
    '------------------------------------------------------------------------------ 
    ' Side 1 is left, any other is right.
    Public Shared Function GetSide(ByVal side As Integer) As AlignmentSide
        Return If(side = 1, AlignmentSide.Left, AlignmentSide.Right)
    End Function
    '------------------------------------------------------------------------------ 
    ' Where the normal of this alignment at the station meets the target alignment: its offset
    ' from this alignment and its X, Y. False when the two do not meet within the target.
    Public Shared Function CalcAlignmentOffsetToThisAlignment(ByVal alignmentId As ObjectId, ByVal station As Double, ByVal offsetTarget As WidthOffsetTarget, ByVal side As AlignmentSide, ByRef offset As Double, ByRef x As Double, ByRef y As Double) As Boolean
        ' Every exception from opening either alignment or from the geometry calls lands in the
        ' Catch and turns into False; the ByRef outputs may then hold values from before the
        ' failure.
        Try
            Dim tm As TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager
            ' Both alignments are opened read-only through the working database's transaction
            ' manager.
            Dim baseline As Alignment = CType(tm.GetObject(alignmentId, OpenMode.ForRead), Alignment)
            Dim target As Alignment = CType(tm.GetObject(offsetTarget.AlignmentId, OpenMode.ForRead), Alignment)
            Dim px, py As Double
            ' The start of the normal is the baseline itself at the station, at offset 0.
            baseline.PointLocation(station, 0.0, px, py)
            ' (sin θ, −cos θ) is the baseline direction turned a quarter turn clockwise, so for
            ' direction 0 the normal is (0, −1) and positive t lies on that side.
            Dim nx As Double = Math.Sin(baseline.Direction), ny As Double = -Math.Cos(baseline.Direction)
            ' The target is treated as a straight line through its start point along its
            ' Direction.
            Dim dx As Double = Math.Cos(target.Direction), dy As Double = Math.Sin(target.Direction)
            ' The 2D cross product of the normal and the target direction is zero exactly when the
            ' two lines are parallel.
            Dim cross As Double = nx * dy - ny * dx
            ' Lines that are parallel within 1e-9 have no single crossing, so the method returns
            ' False instead of dividing by almost zero.
            If Math.Abs(cross) < 0.000000001 Then Return False
            ' Solving P + t·n = S + u·d by crossing both sides with d gives t = ((S − P) × d) / (n
            ' × d); for P = (100, 0), n = (0, −1), S = (0, −2) and d = (1, 0), the cross is 1 and
            ' t = 2.
            Dim t As Double = ((target.StartX - px) * dy - (target.StartY - py) * dx) / cross
            Dim targetStation, targetOffset As Double
            ' With t = 2 from that example, x = 100 and y = 0 + 2 × (−1) = −2, the crossing point
            ' on the target.
            x = px + t * nx
            y = py + t * ny
            target.StationOffset(x, y, targetStation, targetOffset)
            ' n has unit length, so t is the signed distance from the baseline to the crossing, 2
            ' in the example.
            offset = t
            Return True
        Catch
            Return False
        End Try
    End Function
    '------------------------------------------------------------------------------ 
    ' The point marked under that name, names compared without case; Nothing when none is.
    Public Shared Function GetMarkedPoint(ByVal name As String, ByVal corridorState As CorridorState) As PointInMem
        ' The points are scanned in order and the first matching name wins, so a later point
        ' marked under the same name is never returned.
        For Each point As ParamPoint In corridorState.ParamsPoint.Items
            ' The True argument makes the comparison ignore case, so "sw" finds a point marked
            ' "SW".
            If String.Compare(point.Name, name, True) = 0 Then Return point.Value
        Next
        ' Callers must handle Nothing before reading the point's fields.
        Return Nothing
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Sub CalcElevationOnSurface(ByVal surfaceId As ObjectId, ByVal alignmentId As ObjectId, ByVal station As Double, ByVal offset As Double, ByRef elevation As Double)
        ' Unlike CalcAlignmentOffsetToThisAlignment there is no Try, so any failure from opening
        ' the objects or querying the surface reaches the caller.
        Dim tm As TransactionManager = HostApplicationServices.WorkingDatabase.TransactionManager
        Dim alignment As Alignment = CType(tm.GetObject(alignmentId, OpenMode.ForRead), Alignment)
        Dim surface As Autodesk.Civil.Land.DatabaseServices.Surface = CType(tm.GetObject(surfaceId, OpenMode.ForRead), Autodesk.Civil.Land.DatabaseServices.Surface)
        Dim x, y As Double
        ' The station and offset are turned into X, Y on this alignment, and the surface is
        ' sampled there.
        alignment.PointLocation(station, offset, x, y)
        elevation = surface.FindElevationAtXY(x, y)
    End Sub
    '------------------------------------------------------------------------------ 
    Public Shared Sub SetSEAORUnsupportedTag(ByVal corridorState As CorridorState)
        ' The flag is only raised here; nothing in this class clears it.
        corridorState.AxisOfRotationUnsupported = True
    End Sub
    '------------------------------------------------------------------------------ 
End Class
