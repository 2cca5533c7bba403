Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Shared helpers of the rules: the network state, opening parts by id, key and fuzzy compares,
''' and the placement of the current pipe by slope and cover.
''' </summary>
Public Class Utilities

    Private Const c_dTolerance As Double = 0.000001

    Private Sub New()

    End Sub
    '------------------------------------------------------------------------------ 
    Public Shared Function GetNetworkState() As PipeNetworkState
        Return PipeNetworkState.Current
    End Function
    '------------------------------------------------------------------------------ 
    ' A null id gives Nothing.
    Public Shared Function CreateReadOnlyEntity(ByVal id As ObjectId) As DBObject
        Return id.GetObject(OpenMode.ForRead)
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function CreateWritableEntity(ByVal id As ObjectId) As DBObject
        Return id.GetObject(OpenMode.ForWrite)
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function GetCurrentPipe(ByVal networkState As PipeNetworkState) As Pipe
        Return CType(CreateReadOnlyEntity(networkState.CurrentPipeId), Pipe)
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function LongMapContainsKey(ByVal collection As ParamLongCollection, ByVal key As String) As Boolean
        Return collection.Contains(key)
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function DoubleMapContainsKey(ByVal collection As ParamDoubleCollection, ByVal key As String) As Boolean
        Return collection.Contains(key)
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function FuzzyLessThan(ByVal a As Double, ByVal b As Double) As Boolean
        Return a < b - c_dTolerance
    End Function
    '------------------------------------------------------------------------------ 
    Public Shared Function FuzzyGreaterThan(ByVal a As Double, ByVal b As Double) As Boolean
        Return a > b + c_dTolerance
    End Function
    '------------------------------------------------------------------------------ 
    ' Half the inner diameter or width.
    Public Shared Function GetRadiusOfPipe(ByVal pipe As Pipe) As Double
        Return pipe.InnerDiameterOrWidth / 2.0
    End Function
    '------------------------------------------------------------------------------ 
    ' The start goes to the carried elevation. The end follows the minimum slope, or with
    ' coverOnly keeps the pipe's own fall, as there is no cover to place it by.
    Public Shared Sub ApplyWithoutSurface(ByVal networkState As PipeNetworkState, ByVal pipe As Pipe, ByVal coverOnly As Boolean)
        Dim dbPipe As Pipe = CType(CreateWritableEntity(pipe.ObjectId), Pipe)
        Dim dStart As Double = networkState.LastPipeElevation
        Dim dFall As Double
        If coverOnly Then
            dFall = dbPipe.StartPoint.Z - dbPipe.EndPoint.Z
        Else
            dFall = networkState.ParamsDouble.Value(networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_SLOPE)) / 100.0 * dbPipe.Length2DCenterToCenter
        End If
        PlacePipe(networkState, dbPipe, dStart, dStart - dFall)
    End Sub
    '------------------------------------------------------------------------------ 
    ' Each end is kept within the minimum and maximum cover below the surface. The start comes
    ' from the carried elevation. The end keeps the pipe's own fall with coverOnly, else it
    ' follows the minimum slope and goes deeper, up to the maximum slope, where cover is short.
    Public Shared Sub ApplyForSurface(ByVal networkState As PipeNetworkState, ByVal pipe As Pipe, ByVal surface As Autodesk.Civil.Land.DatabaseServices.Surface, ByVal coverOnly As Boolean)
        Dim dbPipe As Pipe = CType(CreateWritableEntity(pipe.ObjectId), Pipe)
        Dim params As ParamDoubleCollection = networkState.ParamsDouble
        Dim dMinCover As Double = params.Value(networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_COVER))
        Dim dMaxCover As Double = params.Value(networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_COVER))
        Dim dRadius As Double = dbPipe.OuterDiameterOrWidth / 2.0

        Dim dStartGround As Double = surface.FindElevationAtXY(dbPipe.StartPoint.X, dbPipe.StartPoint.Y) - dRadius
        Dim dEndGround As Double = surface.FindElevationAtXY(dbPipe.EndPoint.X, dbPipe.EndPoint.Y) - dRadius
        Dim dStart As Double = Math.Min(Math.Max(networkState.LastPipeElevation, dStartGround - dMaxCover), dStartGround - dMinCover)

        Dim dEnd As Double
        If coverOnly Then
            dEnd = dStart - (dbPipe.StartPoint.Z - dbPipe.EndPoint.Z)
            dEnd = Math.Min(Math.Max(dEnd, dEndGround - dMaxCover), dEndGround - dMinCover)
        Else
            Dim dLength As Double = dbPipe.Length2DCenterToCenter
            Dim dMinFall As Double = params.Value(networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_SLOPE)) / 100.0 * dLength
            Dim dMaxFall As Double = params.Value(networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_SLOPE)) / 100.0 * dLength
            dEnd = Math.Max(Math.Min(dStart - dMinFall, dEndGround - dMinCover), dStart - dMaxFall)
        End If
        PlacePipe(networkState, dbPipe, dStart, dEnd)
    End Sub
    '------------------------------------------------------------------------------ 
    ' The downstream end is handed on to the next pipe.
    Private Shared Sub PlacePipe(ByVal networkState As PipeNetworkState, ByVal pipe As Pipe, ByVal dStart As Double, ByVal dEnd As Double)
        PipeElevationModifer.startElevation(pipe) = dStart
        PipeElevationModifer.endElevation(pipe) = dEnd
        networkState.LastPipeElevation = dEnd
    End Sub
    '------------------------------------------------------------------------------ 
End Class
