' Keeps a drop across a junction structure between the pipes that enter it and the pipes that
' leave it. Applying the rule sets the upstream end of every outflow pipe from the lowest inflow
' pipe's downstream end, minus a drop, through PipeElevationModifer, then resizes the structure to
' its pipe depths. Validating measures the current drop and reports it against a maximum. Both
' paths split the structure's connected pipes into inflow and outflow lists and stop unless each
' list has a pipe.
Imports Autodesk.Civil.PipeNetwork.DatabaseServices
Imports Autodesk.Civil.Runtime

Public Class StructureDrop
    Inherits PipeNetworkRule.RuleTemplate
    '------------------------------------------------------------------------------ 
    Const c_dDropAmount As Double = 0.5
    '------------------------------------------------------------------------------ 
    Protected Overrides Sub ApplyRuleImplement(ByVal networkState As Autodesk.Civil.Runtime.PipeNetworkState)
        '-------------------------------------------------------------------------
        If networkState Is Nothing Then Return
        '-------------------------------------------------------------------------
        Dim strDropValue As String = networkState.RuleResourceString(RuleStringResource.STR_DROP_VALUE)
        ' Both resolved strings serve as parameter names: first for reading the rule's values
        ' below, then for storing those values on the structure in layout mode.
        Dim strDropReferenceLocation As String = networkState.RuleResourceString(RuleStringResource.STR_DROP_REFERENCE_LOCATION)
        '-------------------------------------------------------------------------
        Dim [structure] As [Structure] = Utilities.CreateWritableEntity(networkState.CurrentStructureId)
        ' The structure is opened for write because layout mode adds parameters to it and
        ' ResizeByPipeDepths changes it; other structure types are left untouched.
        If [structure] Is Nothing Then Return
        If [structure].PartType <> PartType.JunctionStructure Then Return
        '-------------------------------------------------------------------------
        Dim paramsDouble As ParamDoubleCollection = networkState.ParamsDouble
        Dim paramsLong As ParamLongCollection = networkState.ParamsLong
        If paramsDouble Is Nothing Or paramsLong Is Nothing Then Return
        Dim dDropValue As Double = paramsDouble.Value(strDropValue)
        ' The reference location is read from the long parameters but kept as a Double;
        ' DropPipesFlowingOut converts it back with CInt.
        Dim dDropReferenceLocation As Double = paramsLong.Value(strDropReferenceLocation)
        '-------------------------------------------------------------------------
        Dim connectedPipesCount As Long = [structure].ConnectedPipesCount
        '------------------------------------------------------------------------- 

        If networkState.IsInLayoutMode Then
            ' In layout mode the current pipe is read so that its outer size and wall thickness,
            ' along with the rule's reference location and drop value, are recorded as parameters
            ' of the structure.
            Dim lastPipe As Pipe = Utilities.CreateReadOnlyEntity(networkState.CurrentPipeId)
            If lastPipe IsNot Nothing Then
                '-------------------------------------------------------------------------
                [structure].ParamsDouble.Add("OuterDiameterOrWidth", lastPipe.OuterDiameterOrWidth)
                [structure].ParamsDouble.Add("LastPipeWallThickness", lastPipe.WallThickness)
                '-------------------------------------------------------------------------
                [structure].ParamsLong.Add(strDropReferenceLocation, CInt(dDropReferenceLocation))
                [structure].ParamsDouble.Add(strDropValue, dDropValue)
            End If
        End If

        ' At least two pipes are needed for one to enter and one to leave; with fewer, the
        ' structure is not resized either.
        If connectedPipesCount < 2 Then Exit Sub
        '------------------------------------------------------------------------- 
        Dim arrayFlowInPipes As New List(Of Pipe)
        Dim arrayFlowOutPipes As New List(Of Pipe)
        Dim ipe As Integer
        '------------------------------------------------------------------------- 
        For ipe = 0 To connectedPipesCount - 1
            ' The two flags are tested separately, so a pipe that reports both is added to both
            ' lists. Pipes are opened read-only here because only their end elevations are read.
            Dim pipeFlowingIn As Boolean = [structure].IsConnectedPipeFlowingIn(ipe)
            Dim pipeFlowingOut As Boolean = [structure].IsConnectedPipeFlowingOut(ipe)
            '----------------------------------------------------------------------
            If pipeFlowingIn Then
                Dim flowInPipe As Pipe = Utilities.CreateReadOnlyEntity([structure].ConnectedPipe(ipe))
                arrayFlowInPipes.Add(flowInPipe)
            End If
            '----------------------------------------------------------------------
            If pipeFlowingOut Then
                Dim flowOutPipe As Pipe = Utilities.CreateReadOnlyEntity([structure].ConnectedPipe(ipe))
                arrayFlowOutPipes.Add(flowOutPipe)
            End If
        Next
        '-------------------------------------------------------------------------
        Dim cFlowInPipesCount As Long = arrayFlowInPipes.Count
        Dim cFlowOutPipesCount As Long = arrayFlowOutPipes.Count
        '-------------------------------------------------------------------------
        If cFlowInPipesCount = 0 Or cFlowOutPipesCount = 0 Then Return
        '-------------------------------------------------------------------------
        Dim pipeControllingElevation As Pipe
        Dim dFlowInElevation As Double
        '-------------------------------------------------------------------------
        pipeControllingElevation = GetLowestFlowInPipeElevation(arrayFlowInPipes, dFlowInElevation)
        ' The structure is resized after this call, so its depth follows the lowered outflow
        ' pipes.
        DropPipesFlowingOut(networkState, dDropValue, dDropReferenceLocation, pipeControllingElevation, dFlowInElevation)
        '-------------------------------------------------------------------------
        [structure].ResizeByPipeDepths()
        '-------------------------------------------------------------------------
    End Sub
    '------------------------------------------------------------------------------ 
    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As Autodesk.Civil.Runtime.PipeNetworkState)
        '-------------------------------------------------------------------------
        If networkState Is Nothing Then Return
        '-------------------------------------------------------------------------
        Dim strDropValue As String = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_DROP_VALUE)
        '-------------------------------------------------------------------------
        Dim [structure] As [Structure] = Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId)
        ' Opened read-only because validation writes values and messages only through the network
        ' state, not to the structure.
        If [structure] Is Nothing Then Return
        '-------------------------------------------------------------------------
        Dim paramsDouble As ParamDoubleCollection = networkState.ParamsDouble
        If paramsDouble Is Nothing Then Return
        '-------------------------------------------------------------------------
        Dim paramsLong As ParamLongCollection = networkState.ParamsLong
        If paramsDouble Is Nothing Or paramsLong Is Nothing Then Return
        '-------------------------------------------------------------------------
        Dim dDropValue As Double = paramsDouble.Value(strDropValue)
        '-------------------------------------------------------------------------
        Dim strErrVal1 As String
        ' A non-junction structure gets an error under the maximum drop parameter name, and no
        ' drop is measured.
        If [structure].PartType <> PartType.JunctionStructure Then
            strErrVal1 = networkState.RuleResourceString(RuleStringResource.STR_RULE_APPLIES_TO_JUNCTION_STRUCTURES_ONLY)
            networkState.SetErrorMsgOnCurrentPart(strDropValue, strErrVal1)
            Exit Sub
        End If
        '-------------------------------------------------------------------------
        Dim connectedPipesCount As Long = [structure].ConnectedPipesCount
        ' Fewer than two pipes, or no inflow or no outflow pipe below, ends validation without
        ' recording a drop or an error.
        If connectedPipesCount < 2 Then Exit Sub
        '------------------------------------------------------------------------- 
        Dim arrayFlowInPipes As New List(Of Pipe)
        Dim arrayFlowOutPipes As New List(Of Pipe)
        Dim ipe As Integer
        '------------------------------------------------------------------------- 
        For ipe = 0 To connectedPipesCount - 1
            Dim pipeFlowingIn As Boolean = [structure].IsConnectedPipeFlowingIn(ipe)
            Dim pipeFlowingOut As Boolean = [structure].IsConnectedPipeFlowingOut(ipe)
            '----------------------------------------------------------------------
            If pipeFlowingIn Then
                Dim flowInPipe As Pipe = Utilities.CreateReadOnlyEntity([structure].ConnectedPipe(ipe))
                arrayFlowInPipes.Add(flowInPipe)
            End If
            '----------------------------------------------------------------------
            If pipeFlowingOut Then
                Dim flowOutPipe As Pipe = Utilities.CreateReadOnlyEntity([structure].ConnectedPipe(ipe))
                arrayFlowOutPipes.Add(flowOutPipe)
            End If
        Next
        '-------------------------------------------------------------------------
        Dim cFlowInPipesCount As Long = arrayFlowInPipes.Count
        Dim cFlowOutPipesCount As Long = arrayFlowOutPipes.Count
        '-------------------------------------------------------------------------
        If cFlowInPipesCount = 0 Or cFlowOutPipesCount = 0 Then Return
        '-------------------------------------------------------------------------
        Dim highestFlowOutElevation As Double
        Dim lowestFlowInElevation As Double
        Dim dCurrentDrop As Double
        Dim strErrVal2 As String
        '-------------------------------------------------------------------------
        GetHighestFlowOutPipeElevation(arrayFlowOutPipes, highestFlowOutElevation)
        GetLowestFlowInPipeElevation(arrayFlowInPipes, lowestFlowInElevation)
        '-------------------------------------------------------------------------
        dCurrentDrop = lowestFlowInElevation - highestFlowOutElevation
        '-------------------------------------------------------------------------
        networkState.SetDoubleOnCurrentPart(strDropValue, dCurrentDrop)
        '-------------------------------------------------------------------------
        If dCurrentDrop > dDropValue Then
            ' The measured drop is already stored, so the part shows its value whether or not this
            ' error is set; a drop equal to the maximum passes.
            strErrVal2 = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_DROP_EXCEEDED)
            networkState.SetErrorMsgOnCurrentPart(strDropValue, strErrVal2)
        End If
        '-------------------------------------------------------------------------
    End Sub
    '------------------------------------------------------------------------------ 
    Private Sub DropPipesFlowingOut(ByVal networkState As Autodesk.Civil.Runtime.PipeNetworkState, ByVal dDropAmount As Double, ByVal dDropPreference As Double, ByVal oPipeToGuideFrom As Pipe, ByVal dElevationFlowIn As Double)
        '-------------------------------------------------------------------------
        Dim [structure] As [Structure] = Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId)
        ' Reopens the current structure read-only just to walk its connected pipes. Each outflow
        ' pipe is then opened for write, and its upstream end is set from dElevationFlowIn, the
        ' pipe radii and the drop amount.
        If [structure] Is Nothing Then Return
        '-------------------------------------------------------------------------
        If oPipeToGuideFrom Is Nothing Then Return
        '-------------------------------------------------------------------------
        Dim connectedPipesCount As Long = [structure].ConnectedPipesCount
        Dim iipe As Integer
        '-------------------------------------------------------------------------
        For iipe = 0 To connectedPipesCount - 1
            ' Pipes are re-tested by index instead of taken from the caller's outflow list,
            ' because that list holds pipes opened read-only.
            If [structure].IsConnectedPipeFlowingOut(iipe) Then
                Dim flowPipe As Pipe = Utilities.CreateWritableEntity([structure].ConnectedPipe(iipe))
                ' The upstream end is the end point for EndToStart flow and the start point for
                ' any other direction, and every later write picks its end the same way.
                Dim PipeFlowDirection As FlowDirectionType = flowPipe.FlowDirection
                '-------------------------------------------------------------------------
                If PipeFlowDirection = FlowDirectionType.EndToStart Then
                    ' This first write stays as the result whenever the reference location is not
                    ' 0, 1 or 2, since none of the branches below then replaces it.
                    PipeElevationModifer.endElevation(flowPipe) = dElevationFlowIn
                Else
                    PipeElevationModifer.startElevation(flowPipe) = dElevationFlowIn
                End If
                '------------------------------------------------------------------------- 
                Dim iDropPreference As Integer = CInt(dDropPreference)
                If iDropPreference = 0 Then
                    ' Case 0 treats dElevationFlowIn plus the guide pipe's radius as the shared
                    ' center elevation: result = flowIn + Rguide - Rout - drop. With flowIn 100,
                    ' Rguide 0.5, Rout 0.75 and drop 0.1, that gives 99.65.
                    Dim dRadius As Double = Utilities.GetRadiusOfPipe(oPipeToGuideFrom)
                    Dim myRadius As Double = Utilities.GetRadiusOfPipe(flowPipe)
                    '---------------------------------------------------------
                    Dim centerElevation As Double = dElevationFlowIn + dRadius
                    '-------------------------------------------------------------------------
                    If PipeFlowDirection = FlowDirectionType.EndToStart Then
                        PipeElevationModifer.endElevation(flowPipe) = centerElevation - myRadius - dDropAmount
                    Else
                        PipeElevationModifer.startElevation(flowPipe) = centerElevation - myRadius - dDropAmount
                    End If
                End If
                '-------------------------------------------------------------------------
                If iDropPreference = 1 Then
                    ' Case 1 applies the drop straight to dElevationFlowIn; with the same numbers
                    ' that is 100 - 0.1 = 99.9.
                    If PipeFlowDirection = FlowDirectionType.EndToStart Then
                        PipeElevationModifer.endElevation(flowPipe) = dElevationFlowIn - dDropAmount
                    Else
                        PipeElevationModifer.startElevation(flowPipe) = dElevationFlowIn - dDropAmount
                    End If
                End If
                '-------------------------------------------------------------------------
                If iDropPreference = 2 Then
                    ' Case 2 goes down one guide radius and up one outflow radius before the drop:
                    ' 100 - 0.5 + 0.75 - 0.1 = 100.15. A larger outflow pipe can therefore end up
                    ' above dElevationFlowIn.
                    Dim underlyingElevation As Double = dElevationFlowIn - Utilities.GetRadiusOfPipe(oPipeToGuideFrom)
                    '-------------------------------------------------------------------------
                    If PipeFlowDirection = FlowDirectionType.EndToStart Then
                        PipeElevationModifer.endElevation(flowPipe) = underlyingElevation + Utilities.GetRadiusOfPipe(flowPipe) - dDropAmount
                    Else
                        PipeElevationModifer.startElevation(flowPipe) = underlyingElevation + Utilities.GetRadiusOfPipe(flowPipe) - dDropAmount
                    End If
                End If
                '-------------------------------------------------------------------------
                If PipeFlowDirection = FlowDirectionType.EndToStart Then
                    ' If the downstream end is now higher than the new upstream end, it is lowered
                    ' to the upstream elevation, leaving the pipe level instead of running uphill.
                    If flowPipe.StartPoint.Z > flowPipe.EndPoint.Z Then
                        PipeElevationModifer.startElevation(flowPipe) = flowPipe.EndPoint.Z
                    End If
                Else
                    If flowPipe.EndPoint.Z > flowPipe.StartPoint.Z Then
                        PipeElevationModifer.endElevation(flowPipe) = flowPipe.StartPoint.Z
                    End If
                End If
                '-------------------------------------------------------------------------
                If PipeFlowDirection = FlowDirectionType.EndToStart Then
                    ' Records the upstream elevation on the network state; with several outflow
                    ' pipes each one overwrites it, so the last pipe in connection order wins.
                    networkState.LastPipeElevation = flowPipe.EndPoint.Z
                Else
                    networkState.LastPipeElevation = flowPipe.StartPoint.Z
                End If
                '-------------------------------------------------------------------------
            End If
        Next
    End Sub
    '------------------------------------------------------------------------------ 
    Private Function GetHighestFlowOutPipeElevation(ByVal arrayPipes As List(Of Pipe), ByRef highestElevation As Double) As Pipe
        '-------------------------------------------------------------------------
        Dim myElevation As Double
        ' Returns the outflow pipe whose upstream end is highest and passes that elevation out
        ' through highestElevation. The first pipe seeds the maximum and only a strictly higher
        ' one replaces it, so ties keep the earlier pipe. An empty list returns Nothing and 0.
        Dim dHighest As Double
        Dim pipeAtHighestElevation As Pipe = Nothing
        '-------------------------------------------------------------------------
        Dim i As Integer
        For i = 0 To arrayPipes.Count - 1
            Dim checkPipe As Pipe = arrayPipes(i)
            '-------------------------------------------------------------------------
            If checkPipe.FlowDirection = FlowDirectionType.EndToStart Then
                ' For an outflow pipe the upstream end is the end point for EndToStart flow and
                ' the start point otherwise.
                myElevation = checkPipe.EndPoint.Z
            ElseIf checkPipe.FlowDirection = FlowDirectionType.StartToEnd Then
                myElevation = checkPipe.StartPoint.Z
            Else
                ' Directions other than the two named ones are treated like StartToEnd.
                myElevation = checkPipe.StartPoint.Z
            End If
            '-------------------------------------------------------------------------
            If i = 0 Then
                dHighest = myElevation
                pipeAtHighestElevation = checkPipe
            ElseIf myElevation > dHighest Then
                dHighest = myElevation
                pipeAtHighestElevation = checkPipe
            End If
        Next
        '-------------------------------------------------------------------------
        highestElevation = dHighest
        Return pipeAtHighestElevation
    End Function
    '------------------------------------------------------------------------------ 
    Private Function GetLowestFlowInPipeElevation(ByVal arrayPipes As List(Of Pipe), ByRef lowestElevation As Double) As Pipe
        '-------------------------------------------------------------------------
        Dim myElevation As Double
        ' Mirrors GetHighestFlowOutPipeElevation for inflow pipes: it reads each pipe's downstream
        ' end and keeps the lowest, keeping the earlier pipe on ties. An empty list returns
        ' Nothing and 0, which callers avoid by checking the list counts first.
        Dim dLowest As Double

        Dim i As Integer
        Dim pipeAtLowestElevation As Pipe = Nothing
        '-------------------------------------------------------------------------
        For i = 0 To arrayPipes.Count - 1
            Dim checkPipe As Pipe = arrayPipes(i)
            '-------------------------------------------------------------------------
            If checkPipe.FlowDirection = FlowDirectionType.EndToStart Then
                ' An inflow pipe's downstream end is the start point for EndToStart flow and the
                ' end point otherwise, including directions that are neither named value.
                myElevation = checkPipe.StartPoint.Z
            ElseIf checkPipe.FlowDirection = FlowDirectionType.StartToEnd Then
                myElevation = checkPipe.EndPoint.Z
            Else
                myElevation = checkPipe.EndPoint.Z
            End If
            '-------------------------------------------------------------------------
            If i = 0 Then
                dLowest = myElevation
                pipeAtLowestElevation = checkPipe
            ElseIf myElevation < dLowest Then
                dLowest = myElevation
                pipeAtLowestElevation = checkPipe
            End If
        Next
        '-------------------------------------------------------------------------
        lowestElevation = dLowest
        Return pipeAtLowestElevation
    End Function
    '------------------------------------------------------------------------------ 
End Class
