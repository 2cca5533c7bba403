Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices

Public Class PipeLength
    Inherits RuleTemplate

    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        Dim currentPipe As Pipe = Utilities.GetCurrentPipe(networkState)
        If currentPipe Is Nothing Then Exit Sub

        Dim dParamDoubles As ParamDoubleCollection = networkState.ParamsDouble()

        Dim sPipeMaxLengthKey As String = Nothing
        Dim sPipeMinLengthKey As String = Nothing

        sPipeMaxLengthKey = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_LENGTH)
        sPipeMinLengthKey = networkState.RuleResourceString(RuleStringResource.STR_MINIMUM_LENGTH)

        ' Set the modified Pipe length...
        ' Get the length of the current pipe...
        Dim dRequiredMax_pipeLength As Double
        ' Both limits are compared with the 3D centre-to-centre length.
        dRequiredMax_pipeLength = dParamDoubles.Value(sPipeMaxLengthKey)
        ' Check to see if the pipe needs to exceed the maximum length
        If currentPipe.Length3DCenterToCenter > dRequiredMax_pipeLength Then

            ' Yes, the pipe exceeds the maximum Length, set an error
            ' value to be returned in the User Prompt set
            Dim dTargetMaxLength As Double = currentPipe.Length3DCenterToCenter - dRequiredMax_pipeLength
            ' Overshoot rounded to two decimals: a length of 105.237 against a maximum of 100
            ' gives 5.24.
            dTargetMaxLength = CDbl(Format(dTargetMaxLength, "#.00"))

            ' Get the error message text for the prompt
            Dim errorString As String = Nothing
            ' The message is the resource text with the overshoot appended directly after it.
            errorString = networkState.RuleResourceString(RuleStringResource.STR_EXCEEDS_THE_MAXIMUM_PIPE_LENGTH_BY) & CStr(dTargetMaxLength)

            ' Set the error message against a specific parameter value for display on
            ' the user Pipe InputForm 
            networkState.SetErrorMsgOnCurrentPart(sPipeMaxLengthKey, errorString)
        End If

        Dim dRequiredMin_pipeLength As Double
        dRequiredMin_pipeLength = dParamDoubles.Value(sPipeMinLengthKey)
        ' Check to see current length is less than required min length
        ' This rule can be ignored when computing elevations, so only set
        ' an error message
        If currentPipe.Length3DCenterToCenter < dRequiredMin_pipeLength Then
            ' Yes, the pipe does not exceed the minimum Length, set an error
            ' value to be returned in the User Prompt set
            Dim dTargetMinLength As Double = dRequiredMin_pipeLength - currentPipe.Length3DCenterToCenter
            ' Shortfall rounded to two decimals: a minimum of 10 against 8.456 gives 1.54.
            dTargetMinLength = CDbl(Format(dTargetMinLength, "#.00"))

            ' Get the error message text for the prompt
            Dim errorString As String = "Exceeds the minimum pipe length by " & CStr(dTargetMinLength)

            ' Set the error message against a specific parameter value for display on
            ' the user Pipe InputForm 
            networkState.SetErrorMsgOnCurrentPart(sPipeMinLengthKey, errorString)
        End If

        ' Apply the length whether it is in range min or max
        Dim dTargetLength As Double = CDbl(Format(currentPipe.Length3DCenterToCenter, "#.00"))
        ' Save the modified pipe's length
        networkState.SetDoubleOnCurrentPart(sPipeMinLengthKey, dTargetLength)
        ' Both keys receive the same rounded current length, after any error messages have
        ' been set.
        networkState.SetDoubleOnCurrentPart(sPipeMaxLengthKey, dTargetLength)

    End Sub

End Class
