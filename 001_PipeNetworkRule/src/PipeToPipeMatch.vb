Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class PipeToPipeMatch
    Inherits RuleTemplate

    Protected Overrides Sub ApplyRuleImplement(ByVal networkState As PipeNetworkState)
        ' Access the database in readwrite mode
        If networkState Is Nothing Then Exit Sub

        ' Get a pipe that's editable in the database
        Dim dbCurrentPipe As Pipe = CType(Utilities.CreateWritableEntity(networkState.CurrentPipeId), Pipe)
        If dbCurrentPipe Is Nothing Then Exit Sub

        ' Get the parameter list for the current pipe
        Dim dParamDoubles As ParamDoubleCollection = networkState.ParamsDouble()
        If dParamDoubles Is Nothing Then Exit Sub

        Dim lParamLongs As ParamLongCollection = networkState.ParamsLong()
        If lParamLongs Is Nothing Then Exit Sub

        ' WHITE LIST PARAM UPDATE Step: 1
        ' WHITE LIST PARAM UPDATE Step: 2
        Dim coverKey As String = networkState.RuleResourceString(RuleStringResource.STR_DROP_VALUE)
        Dim pipeMatchKey As String = networkState.RuleResourceString(RuleStringResource.STR_MATCH_LOCATION)

        ' Load current values to be loaded into the db
        Dim pipeMatchValue As Double = lParamLongs.Value(pipeMatchKey)

        ' Return if the link structure isn't an okay structure
        Dim dbLinkStructure As [Structure] = CType(Utilities.CreateWritableEntity(dbCurrentPipe.StartStructureId), [Structure])
        ' A pipe with no start structure is left as is.
        If dbLinkStructure Is Nothing Then Exit Sub ' A pre-existing link in the drawing with no structure?!!!  We can't resolve anything.

        'Return if the link structure isn't a manhole structure
        If dbLinkStructure.PartType <> PartType.Structure Then Exit Sub

        'Get connected pipes
        'Loop through the connected pipes and keep the lowest pipe flowing in
        'to be used in setting the current linework elevation
        Dim dbPipe As Pipe = Nothing
        Dim i As Integer
        ' Among pipes flowing into the start structure, keeps the one whose EndPoint.Z is
        ' lowest. On a tie, the first one found stays.
        For i = 0 To dbLinkStructure.ConnectedPipesCount - 1
            If (dbLinkStructure.IsConnectedPipeFlowingIn(i)) Then
                If (dbPipe Is Nothing) Then
                    dbPipe = CType(Utilities.CreateReadOnlyEntity(dbLinkStructure.ConnectedPipe(i)), Pipe)
                Else
                    Dim dbPipe2 As Pipe = CType(Utilities.CreateReadOnlyEntity(dbLinkStructure.ConnectedPipe(i)), Pipe)
                    If (dbPipe2.EndPoint.Z < dbPipe.EndPoint.Z) Then
                        dbPipe = dbPipe2
                    End If
                End If
            End If
        Next

        ' With no incoming pipe, nothing moves and the structure is not resized.
        If dbPipe Is Nothing Then Exit Sub

        ' Get last cover positon
        Dim dLastCover As Double = networkState.ParamsDouble.Value(coverKey)

        ' Get matching pipe data diameter
        Dim dLastOuterDiameterOrWidth As Double = dbPipe.OuterDiameterOrWidth
        ' Get matching pipe data diameter
        Dim dLastWallThickness As Double = dbPipe.WallThickness
        ' Get the Pipe's current elevation
        Dim dLastPipeRadiusOrHeight As Double = ((dLastOuterDiameterOrWidth) - (dLastWallThickness * 2.0)) / 2.0

        ' Get current pipe data diameter
        Dim dOuterDiameterOrWidth As Double = dbCurrentPipe.OuterDiameterOrWidth
        ' Get current pipe data diameter
        Dim dWallThickness As Double = dbCurrentPipe.WallThickness
        ' Get the Pipe's current elevation
        Dim dPipeRadiusOrHeight As Double = ((dOuterDiameterOrWidth) - (dWallThickness * 2.0)) / 2.0

        ' Get the Pipe's current slope
        Dim dSlope As Double = dbCurrentPipe.Slope

        ' The Long parameter is compared as a Double. Values other than 0, 1 or 2 skip all
        ' three blocks, but the flow-direction step below still runs.
        If pipeMatchValue = 0.0 Then
            PipeElevationModifer.startElevation(dbCurrentPipe) = dbPipe.EndPoint.Z + dLastPipeRadiusOrHeight
            ' Reads StartPoint.Z after the line above has run, so these two lines must keep
            ' their order.
            PipeElevationModifer.startElevation(dbCurrentPipe) = (dbCurrentPipe.StartPoint.Z - dPipeRadiusOrHeight - dLastCover)
        End If

        If pipeMatchValue = 1.0 Then
            PipeElevationModifer.startElevation(dbCurrentPipe) = (dbPipe.EndPoint.Z - dLastCover)
        End If
        ' Get the last Pipe's cover setting and the current cover setting
        ' To determine elevation decrease
        If pipeMatchValue = 2.0 Then
            PipeElevationModifer.startElevation(dbCurrentPipe) = dbPipe.EndPoint.Z - dLastPipeRadiusOrHeight
            ' Reads StartPoint.Z after the line above has run, so the order matters here too.
            PipeElevationModifer.startElevation(dbCurrentPipe) = (dbCurrentPipe.StartPoint.Z + dPipeRadiusOrHeight - dLastCover)
        End If

        'Update the cover to account for no cover option.
        If dbCurrentPipe.FlowDirection = FlowDirectionType.Forward Then
            PipeElevationModifer.endElevation(dbCurrentPipe) = dbCurrentPipe.StartPoint.Z - (dSlope * dbCurrentPipe.Length2DCenterToCenter)
            ' The recorded elevation is what the next pipe's layout starts from. For a flow
            ' direction other than Forward or Reverse it is not updated.
            networkState.LastPipeElevation = dbCurrentPipe.EndPoint.Z
        ElseIf dbCurrentPipe.FlowDirection = FlowDirectionType.Reverse Then
            ' Reverse: end = start - slope * 2D length.
            PipeElevationModifer.endElevation(dbCurrentPipe) = dbCurrentPipe.StartPoint.Z - (dSlope * dbCurrentPipe.Length2DCenterToCenter)
            networkState.LastPipeElevation = dbCurrentPipe.EndPoint.Z
        End If

        ' Now that all parts have been positioned, we resize the structure
        ' If the sump depth and invert is controlled by pipes, then resize over the structure
        ' over the sump.  Depending on the sump setting, this will occur based on the depth
        ' or the invert settings.
        dbLinkStructure.ResizeByPipeDepths()

    End Sub

    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        ' Get the current pipe from the database
        Dim dbCurrentPipe As Pipe = CType(Utilities.CreateReadOnlyEntity(networkState.CurrentPipeId), Pipe)
        If dbCurrentPipe Is Nothing Then Exit Sub

        ' Return if the link structure isn't an okay structure
        Dim dbDownstructure As [Structure] = CType(Utilities.CreateReadOnlyEntity(dbCurrentPipe.EndStructureId), [Structure])
        Dim dbUpstructure As [Structure] = CType(Utilities.CreateReadOnlyEntity(dbCurrentPipe.StartStructureId), [Structure])

        ' A missing structure at either end means no message is set.
        If dbUpstructure Is Nothing Then Exit Sub
        If dbDownstructure Is Nothing Then Exit Sub


        ' Or evaluates both sides. The message is set when either end is not of PartType
        ' Structure.
        If dbDownstructure.PartType <> PartType.Structure Or dbUpstructure.PartType <> PartType.Structure Then
            networkState.SetErrorMsgOnCurrentPart(networkState.RuleResourceString(RuleStringResource.STR_PIPE_TO_PIPE_MATCH), networkState.RuleResourceString(RuleStringResource.STR_RULE_APPLIES_TO_PIPE_ONLY_RUNS))
        End If

    End Sub

End Class
