Imports Autodesk.Civil.Runtime
Imports Autodesk.Civil.PipeNetwork.DatabaseServices

Public Class MaximumPipeSize
    Inherits RuleTemplate

    Protected Overrides Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

        If networkState Is Nothing Then Exit Sub

        Dim currentStructure As [Structure] = CType(Utilities.CreateReadOnlyEntity(networkState.CurrentStructureId), [Structure])
        If currentStructure Is Nothing Then Exit Sub

        Dim dParamDoubles As ParamDoubleCollection = networkState.ParamsDouble()
        If dParamDoubles Is Nothing Then Exit Sub

        Dim errString As String

        Dim sMaxSizeKey As String = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_PIPE_DIAMETER_OR_WIDTH)
        ' Get the "Maximum Pipe Inner Diameter Or Width" value from the parameter block for this structure
        Dim dMaxDiameterOrWidth As Double
        ' The limit on inner size comes from the parameter block of the current structure, not
        ' from any pipe.
        dMaxDiameterOrWidth = dParamDoubles.Value(sMaxSizeKey)

        Dim i As Integer
        Dim currentPipe As Pipe
        Dim dMaxDiameterOrWidthDifference As Double
        Dim dMaxDiameter As Double
        Dim diameterOrWidthExceeded As Boolean
        Dim dLargestDifference As Double
        Dim dModifiedDiameterOrWidth As Double

        dLargestDifference = 0.0
        dMaxDiameter = 0.0
        diameterOrWidthExceeded = False
        'Get the inner diameter of the connected pipes
        For i = 0 To currentStructure.ConnectedPipesCount - 1
            currentPipe = CType(Utilities.CreateReadOnlyEntity(currentStructure.ConnectedPipe(i)), Pipe)

            ' See if new value is greater than current value    
            If currentPipe.InnerDiameterOrWidth() > dMaxDiameter Then
                dMaxDiameter = currentPipe.InnerDiameterOrWidth()
            End If

            'Check against maximum pipe inner diameter or width
            If (currentPipe.InnerDiameterOrWidth() > dMaxDiameterOrWidth) Then
                diameterOrWidthExceeded = True
                dMaxDiameterOrWidthDifference = (currentPipe.InnerDiameterOrWidth() - dMaxDiameterOrWidth)
                ' Keeps the pipe with the largest overshoot. dLargestDifference starts at
                ' 0.0, so the first exceeding pipe always qualifies.
                If (dMaxDiameterOrWidthDifference > dLargestDifference) Then
                    dLargestDifference = dMaxDiameterOrWidthDifference
                    dModifiedDiameterOrWidth = CDbl(Format(currentPipe.InnerDiameterOrWidth(), "#.00"))
                    networkState.SetDoubleOnCurrentPart(sMaxSizeKey, dModifiedDiameterOrWidth)
                End If
            End If
        Next

        ' Written after the loop, so the value the part keeps is the largest inner size among
        ' all connected pipes.
        networkState.SetDoubleOnCurrentPart(sMaxSizeKey, dMaxDiameter)

        If diameterOrWidthExceeded Then
            errString = networkState.RuleResourceString(RuleStringResource.STR_MAXIMUM_PIPE_SIZE_IS_EXCEEDED)
            networkState.SetErrorMsgOnCurrentPart(sMaxSizeKey, errString)
        End If

    End Sub

End Class
