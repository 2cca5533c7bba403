Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices

Public Class CoverAndSlope
    Inherits RuleTemplate

    Protected Overrides Sub ApplyRuleImplement(ByVal networkState As PipeNetworkState)

        ' The cover adjustment below is the same as PipeCover's, and the resulting
        ' LastPipeElevation is handed to the surface step at the end of this method.
        If networkState Is Nothing Then Exit Sub

        ' Adjust elevation if the linework start structure has a pipe cover of 0 or 1
        Dim currentPipe As Pipe = Utilities.GetCurrentPipe(networkState)

        Dim dbLinkStructure As [Structure] = CType(Utilities.CreateReadOnlyEntity(currentPipe.StartStructureId), [Structure])
        Dim bIsOnFirstPipe As Boolean = (dbLinkStructure Is Nothing)

        ' And binds tighter than AndAlso, so this reads (layout mode And not first pipe)
        ' AndAlso (...). The short-circuit keeps dbLinkStructure from being dereferenced when
        ' it is Nothing, so changing AndAlso to And would throw on the first pipe. All four
        ' keys must exist, or no adjustment is made.
        If networkState.IsInLayoutMode And Not (bIsOnFirstPipe) _
            AndAlso (Utilities.LongMapContainsKey(dbLinkStructure.ParamsLong, networkState.RuleResourceString(RuleStringResource.STR_DROP_REFERENCE_LOCATION)) _
            And Utilities.DoubleMapContainsKey(dbLinkStructure.ParamsDouble, networkState.RuleResourceString(RuleStringResource.STR_DROP_VALUE)) _
            And Utilities.DoubleMapContainsKey(dbLinkStructure.ParamsDouble, "OuterDiameterOrWidth") _
            And Utilities.DoubleMapContainsKey(dbLinkStructure.ParamsDouble, "LastPipeWallThickness")) Then

            Dim pipeCover As Long = dbLinkStructure.ParamsLong.Value(networkState.RuleResourceString(RuleStringResource.STR_DROP_REFERENCE_LOCATION))
            Dim linkCover As Double = dbLinkStructure.ParamsDouble.Value(networkState.RuleResourceString(RuleStringResource.STR_DROP_VALUE))
            Dim lastOuterDiameterOrWidth As Double = dbLinkStructure.ParamsDouble.Value("OuterDiameterOrWidth")
            Dim lastWallThickness As Double = dbLinkStructure.ParamsDouble.Value("LastPipeWallThickness")

            ' Half the inner size: outer 0.50 and wall 0.05 give (0.50 - 0.10) / 2 = 0.20.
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
                ' Only the cover distance is applied here. Pipe sizes play no part for this
                ' setting.
                networkState.LastPipeElevation = networkState.LastPipeElevation - linkCover
            End If

            ' With a pipe cover setting 2 (invert) the change in cover distance need be applied
            ' as well as the difference of inner diameter pipe cover change need be applied
            If pipeCover = 2 Then
                ' Opposite sign to setting 0. Last 0.20 and current 0.30 raise the elevation
                ' by 0.10. Any pipeCover other than 0, 1 or 2 leaves LastPipeElevation
                ' unchanged.
                networkState.LastPipeElevation = networkState.LastPipeElevation - lastInnerPipeRadiusOrHeight
                networkState.LastPipeElevation = networkState.LastPipeElevation + currentInnerPipeRadiusOrHeight
            End If

        End If


        ' Set cover and slope
        ' Validate against surface if one is selected

        Dim surface As Autodesk.Civil.Land.DatabaseServices.Surface = CType(Utilities.CreateReadOnlyEntity(currentPipe.RefSurfaceId), Autodesk.Civil.Land.DatabaseServices.Surface)
        ' This body matches PipeCover.ApplyRuleImplement except for this final argument, which
        ' is False here and True there.
        If surface Is Nothing Then
            Utilities.ApplyWithoutSurface(networkState, currentPipe, False)
        Else
            Utilities.ApplyForSurface(networkState, currentPipe, surface, False)
        End If

    End Sub

    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        Dim currentPipe As Pipe = CType(Utilities.CreateReadOnlyEntity(networkState.CurrentPipeId), Pipe)
        If currentPipe Is Nothing Then Exit Sub

        Dim dParamDoubles As ParamDoubleCollection = networkState.ParamsDouble()


        Dim errString As String
        Dim sMaxSlopeKey As String = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_SLOPE)
        Dim sMinSlopeKey As String = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_SLOPE)
        Dim sMaxCoverKey As String = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_COVER)
        Dim sMinCoverKey As String = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_COVER)

        ' Slope limits are stored as percent and divided by 100 to compare with the pipe's
        ' ratio slope, so 2.0 becomes 0.02.
        Dim dRequiredMin_slope As Double = dParamDoubles.Value(sMinSlopeKey) / 100.0
        Dim dRequiredMax_slope As Double = dParamDoubles.Value(sMaxSlopeKey) / 100.0
        Dim dRequiredMin_cover As Double = dParamDoubles.Value(sMinCoverKey)
        Dim dRequiredMax_cover As Double = dParamDoubles.Value(sMaxCoverKey)


        ' Apply Min and Max Cover first to get the range. 
        Dim dTargetMinimumCover As Double
        dTargetMinimumCover = currentPipe.MinimumCover
        ' Formatting and parsing back rounds to two decimals, so 1.234 becomes 1.23. Format
        ' and CDbl both use the current culture, so the decimal separator survives the round
        ' trip. The rounded value is both stored and compared, so the display agrees with the
        ' check.
        dTargetMinimumCover = CDbl(Format(dTargetMinimumCover, "#.00"))
        networkState.SetDoubleOnCurrentPart(sMinCoverKey, dTargetMinimumCover)

        ' The error is only ever set here, never cleared, when the cover is within range.
        If Utilities.FuzzyLessThan(dTargetMinimumCover, dRequiredMin_cover) Then
            errString = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_COVER_IS_EXCEEDED)
            networkState.SetErrorMsgOnCurrentPart(sMinCoverKey, errString)
        End If

        Dim dTargetMaximumCover As Double
        dTargetMaximumCover = currentPipe.MaximumCover
        dTargetMaximumCover = CDbl(Format(dTargetMaximumCover, "#.00"))
        networkState.SetDoubleOnCurrentPart(sMaxCoverKey, dTargetMaximumCover)

        If Utilities.FuzzyGreaterThan(dTargetMaximumCover, dRequiredMax_cover) Then
            errString = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_COVER_IS_EXCEEDED)
            networkState.SetErrorMsgOnCurrentPart(sMaxCoverKey, errString)
        End If


        ' Now Apply Min and Max slope
        Dim dTargetSlope As Double
        Dim dTargetAbsoluteSlope As Double
        dTargetSlope = currentPipe.Slope
        ' The slope and both limits are rounded to four decimals before comparing, so 0.012345
        ' becomes 0.0123.
        dTargetSlope = CDbl(Format(dTargetSlope, "#.0000"))
        dRequiredMin_slope = CDbl(Format(dRequiredMin_slope, "#.0000"))
        dRequiredMax_slope = CDbl(Format(dRequiredMax_slope, "#.0000"))

        ' Written back times 100 so the part shows percent like the limit parameters. The same
        ' value goes to both slope keys.
        networkState.SetDoubleOnCurrentPart(sMaxSlopeKey, dTargetSlope * 100.0)
        ' A reverse (negative) slope is checked by magnitude, so -0.03 is compared as 0.03.
        dTargetAbsoluteSlope = Math.Abs(dTargetSlope)
        ' We cant really Apply the reverse slope in a structure. We could Apply it to a link though ??? 
        If Utilities.FuzzyGreaterThan(dTargetAbsoluteSlope, dRequiredMax_slope) Then
            errString = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_SLOPE_IS_EXCEEDED)
            networkState.SetErrorMsgOnCurrentPart(sMaxSlopeKey, errString)
        End If


        networkState.SetDoubleOnCurrentPart(sMinSlopeKey, dTargetSlope * 100.0)
        ' We cant really Apply the reverse slope in a structure. We could Apply it to a link though ??? 
        dTargetAbsoluteSlope = Math.Abs(dTargetSlope)
        If Utilities.FuzzyLessThan(dTargetAbsoluteSlope, dRequiredMin_slope) Then
            errString = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_SLOPE_IS_EXCEEDED)
            networkState.SetErrorMsgOnCurrentPart(sMinSlopeKey, errString)
        End If

    End Sub

End Class
