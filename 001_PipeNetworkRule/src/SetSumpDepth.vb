Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices

Public Class SetSumpDepth
    Inherits RuleTemplate

    Protected Overrides Sub ApplyRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        ' Writable, because ControlSumpBy and SumpDepth are changed.
        Dim currentStructure As [Structure] = CType(Utilities.CreateWritableEntity(networkState.CurrentStructureId), [Structure])
        If currentStructure Is Nothing Then Exit Sub

        ' Get the parameter list for the current structure
        Dim dParamDoubles As ParamDoubleCollection = networkState.ParamsDouble()

        ' WHITE LIST PARAM UPDATE Step: 1
        Dim sSumpDepthKey As String = networkState.RuleResourceString(RuleStringResource.STR_SUMP_DEPTH)

        ' WHITE LIST PARAM UPDATE Step: 2
        Dim dSumpDepth As Double = dParamDoubles.Value(sSumpDepthKey)

        ' Set any additional property required
        ' Set the Structure (Sump) Depth and compute the invert as pipe dependent
        currentStructure.ControlSumpBy = StructureControlSumpType.Depth
        ' ControlSumpBy is set to Depth before the depth is assigned and before the resize, so
        ' the resize works from this depth rather than from a fixed invert.
        currentStructure.SumpDepth = dSumpDepth

        ' Resize the invert and sump depth of the structure, based on the attached pipe inverts.
        ' If the invert of the sump is controlled by depth, then will resize the structure's
        ' invert based on the depth of the sump.  If the depth of the sump is controlled
        ' by the invert, then it will resize the structure's sump depth based on the
        ' invert.
        currentStructure.ResizeByPipeDepths()

    End Sub

    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        Dim currentStructure As [Structure] = CType(Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId), [Structure])
        If currentStructure Is Nothing Then Exit Sub

        ' WHITE LIST PARAM UPDATE Step: 1
        Dim sSumpDepth As String = networkState.RuleResourceString(RuleStringResource.STR_SUMP_DEPTH)

        ' Set the currently computed sump depth and save it in the the parameter
        ' Force this value to be displayed as a parameter in the Part's Input property sheet pane.
        networkState.SetDoubleOnCurrentPart(sSumpDepth, currentStructure.SumpDepth())

    End Sub
End Class
