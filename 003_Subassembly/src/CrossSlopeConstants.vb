Imports Autodesk.Civil
Imports Autodesk.Civil.Runtime

''' <summary>
''' Cross-slope segment types for Alignment.GetCrossSlopeAtStation and the parameter type of a
''' slope with a direction.
''' </summary>
Public Module CrossSlopeConstants
    Public Const AeccLeft As SuperelevationCrossSegmentType = SuperelevationCrossSegmentType.LeftOutLaneCrossSlope
    Public Const AeccRight As SuperelevationCrossSegmentType = SuperelevationCrossSegmentType.RightOutLaneCrossSlope
    Public Const AeccFinished_Left As SuperelevationCrossSegmentType = SuperelevationCrossSegmentType.LeftOutShoulderCrossSlope
    Public Const AeccFinished_Right As SuperelevationCrossSegmentType = SuperelevationCrossSegmentType.RightOutShoulderCrossSlope
    Public Const TYPEINFO_SLOPEDIRECTION As TypeInfoDouble = TypeInfoDouble.SlopeDirection
End Module
