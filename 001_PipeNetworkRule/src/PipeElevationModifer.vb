' Writes only the Z of a pipe's start or end point and keeps its plan X and Y. It does this
' through two shared write-only properties indexed by the pipe, used as
' PipeElevationModifer.startElevation(pipe) = z. StructureDrop passes pipes opened with
' Utilities.CreateWritableEntity.
Imports Autodesk.Civil.PipeNetwork.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class PipeElevationModifer

    ''' <summary>
    ''' The constructor is private, so the class is never instantiated and only its Shared
    ''' properties are used.
    ''' </summary>
    Private Sub New()

    End Sub
    '------------------------------------------------------------------------------ 
    Public Shared WriteOnly Property startElevation(ByVal c3dPipe As Pipe) As Double
        Set(ByVal newElevation As Double)
            With c3dPipe
                ' Point3d is immutable, so the point is replaced by a new one that keeps X and
                ' Y.
                .StartPoint = New Autodesk.AutoCAD.Geometry.Point3d(.StartPoint.X, .StartPoint.Y, newElevation)
            End With
        End Set
    End Property
    '------------------------------------------------------------------------------ 
    Public Shared WriteOnly Property endElevation(ByVal c3dPipe As Pipe) As Double
        Set(ByVal newElevation As Double)
            With c3dPipe
                .EndPoint = New Autodesk.AutoCAD.Geometry.Point3d(.EndPoint.X, .EndPoint.Y, newElevation)
            End With
        End Set
    End Property
    '------------------------------------------------------------------------------ 
End Class
