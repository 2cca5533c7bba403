Public Module Outputs

    ' The value of an output parameter the subassembly declared.
    Public Function Output(ByVal state As CorridorState, ByVal name As String) As Double
        Return state.ParamsDouble.Items.Single(Function(p) p.Name = name AndAlso p.Access = ParamAccessType.Output).Value
    End Function

End Module
