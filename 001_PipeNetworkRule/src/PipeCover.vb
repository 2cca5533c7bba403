Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class PipeCover
    Inherits RuleTemplate

    Protected Overrides Sub ApplyRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        ' Adjust elevation if the linework start structure has a pipe cover of 0 or 1
        Dim currentPipe As Pipe = Utilities.GetCurrentPipe(networkState)

        Dim dbLinkStructure As [Structure] = CType(Utilities.CreateReadOnlyEntity(currentPipe.StartStructureId), [Structure])
        Dim bIsOnFirstPipe As Boolean = (dbLinkStructure Is Nothing)

        ' And binds tighter than AndAlso, so dbLinkStructure is only dereferenced when it is
        ' not Nothing. The adjustment needs all four keys to be present.
        If networkState.IsInLayoutMode And Not (bIsOnFirstPipe) _
            AndAlso (Utilities.LongMapContainsKey(dbLinkStructure.ParamsLong, networkState.RuleResourceString(RuleStringResource.STR_DROP_REFERENCE_LOCATION)) _
            And Utilities.DoubleMapContainsKey(dbLinkStructure.ParamsDouble, networkState.RuleResourceString(RuleStringResource.STR_DROP_VALUE)) _
            And Utilities.DoubleMapContainsKey(dbLinkStructure.ParamsDouble, "OuterDiameterOrWidth") _
            And Utilities.DoubleMapContainsKey(dbLinkStructure.ParamsDouble, "LastPipeWallThickness")) Then

            Dim pipeCover As Long = dbLinkStructure.ParamsLong.Value(networkState.RuleResourceString(RuleStringResource.STR_DROP_REFERENCE_LOCATION))
            Dim linkCover As Double = dbLinkStructure.ParamsDouble.Value(networkState.RuleResourceString(RuleStringResource.STR_DROP_VALUE))

            Dim lastOuterDiameterOrWidth As Double = dbLinkStructure.ParamsDouble.Value("OuterDiameterOrWidth")
            Dim lastWallThickness As Double = dbLinkStructure.ParamsDouble.Value("LastPipeWallThickness")

            ' Half the inner size: outer 0.50 and wall 0.05 give 0.20.
            Dim lastInnerPipeRadiusOrHeight As Double = (lastOuterDiameterOrWidth - (lastWallThickness * 2.0)) / 2.0
            Dim currentInnerPipeRadiusOrHeight As Double = (currentPipe.OuterDiameterOrWidth - (currentPipe.WallThickness * 2.0)) / 2.0

            ' With a pipe cover setting 0 (Off) the change inner diameter of the pipe change cover need only be applied if > 0
            If pipeCover = 0 Then
                ' Net change is last half-size minus current half-size. Last 0.20 and current
                ' 0.30 lower the elevation by 0.10.
                networkState.LastPipeElevation = networkState.LastPipeElevation + lastInnerPipeRadiusOrHeight
                networkState.LastPipeElevation = networkState.LastPipeElevation - currentInnerPipeRadiusOrHeight
            End If

            ' With a pipe cover setting 1 (crown) the change of cover distance need be applied
            ' and the difference of inner diameter of the pipe cover changed need not be applied
            If pipeCover = 1 Then
                networkState.LastPipeElevation = networkState.LastPipeElevation - linkCover
            End If

            ' With a pipe cover setting 2 (invert) the change in cover distance need be applied
            ' as well as the difference of inner diameter pipe cover change need be applied
            If pipeCover = 2 Then
                ' Opposite sign to setting 0. Any pipeCover other than 0, 1 or 2 leaves the
                ' elevation untouched.
                networkState.LastPipeElevation = networkState.LastPipeElevation - lastInnerPipeRadiusOrHeight
                networkState.LastPipeElevation = networkState.LastPipeElevation + currentInnerPipeRadiusOrHeight
            End If

        End If


        ' Set cover and slope
        ' Validate against surface if one is selected

        Dim surface As Autodesk.Civil.Land.DatabaseServices.Surface = CType(Utilities.CreateReadOnlyEntity(currentPipe.RefSurfaceId), Autodesk.Civil.Land.DatabaseServices.Surface)
        If surface Is Nothing Then
            ' Same call as in CoverAndSlope, but with True as the final argument.
            Utilities.ApplyWithoutSurface(networkState, currentPipe, True)
        Else
            Utilities.ApplyForSurface(networkState, currentPipe, surface, True)
        End If


    End Sub

    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        Dim currentPipe As Pipe = Utilities.GetCurrentPipe(networkState)
        If currentPipe Is Nothing Then Exit Sub

        Dim dParamDoubles As ParamDoubleCollection = networkState.ParamsDouble()
        If dParamDoubles Is Nothing Then Exit Sub

        ' See if we need to validate against a surface

        Dim surface As Autodesk.Civil.Land.DatabaseServices.Surface = CType(Utilities.CreateReadOnlyEntity(currentPipe.RefSurfaceId), Autodesk.Civil.Land.DatabaseServices.Surface)
        ' Without a reference surface there is no cover check at all, and earlier messages on
        ' the cover keys are left as they were.
        If surface Is Nothing Then Exit Sub

        Dim sMaxCoverKey As String = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_COVER)
        Dim sMinCoverKey As String = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_COVER)

        Dim dRequiredMin_cover As Double = dParamDoubles.Value(sMinCoverKey)
        Dim dRequiredMax_cover As Double = dParamDoubles.Value(sMaxCoverKey)


        ' Apply Min and Max Cover 

        Dim pathMinCover As Point3d()
        Dim minCoverDist As Double()
        Dim minCoverDiff As Double()

        ' Returns only the violation flag for the decision here. The three arrays are passed
        ' ByRef for the call to fill.
        Dim bIsViolatingMinCover As Boolean = currentPipe.IsMinCoverViolated(dRequiredMin_cover, pathMinCover, minCoverDist, minCoverDiff)

        ' Stored unrounded, unlike CoverAndSlope, which rounds to two decimals first.
        networkState.SetDoubleOnCurrentPart(sMinCoverKey, currentPipe.MinimumCover)

        Dim pathMaxCover As Point3d()
        Dim maxCoverDist As Double()
        Dim maxCoverDiff As Double()

        Dim bIsViolatingMaxCover As Boolean = currentPipe.IsMaxCoverViolated(dRequiredMax_cover, pathMaxCover, maxCoverDist, maxCoverDiff)

        networkState.SetDoubleOnCurrentPart(sMaxCoverKey, currentPipe.MaximumCover)

        Dim sErrorMessage As String

        ' The message is always written, empty when the cover holds, so it follows the latest
        ' validation. CoverAndSlope only ever sets it.
        sErrorMessage = ""
        If bIsViolatingMinCover = True Then sErrorMessage = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_COVER_IS_EXCEEDED)
        networkState.SetErrorMsgOnCurrentPart(sMinCoverKey, sErrorMessage)

        sErrorMessage = ""
        If bIsViolatingMaxCover = True Then sErrorMessage = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_COVER_IS_EXCEEDED)
        networkState.SetErrorMsgOnCurrentPart(sMaxCoverKey, sErrorMessage)

    End Sub
End Class
