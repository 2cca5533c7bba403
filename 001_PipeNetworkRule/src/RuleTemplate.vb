' Gives pipe network rules four public entry points. Each one fetches the current PipeNetworkState
' from Utilities.GetNetworkState and passes it to an overridable hook that does nothing by
' default, so a subclass overrides only the phases it needs. The input and output parameter phases
' run their hooks inside a transaction on the working database, committed on success and aborted
' on an exception. ApplyRule and ValidateRule start no transaction of their own.
Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

Public MustInherit Class RuleTemplate

    Public Sub GetInputParameters()
        Dim transaction As Transaction = Nothing
        '-------------------------------------------------------------------------
        Try
            transaction = StartTransaction()
            GetInputParametersImplement(Utilities.GetNetworkState())
            transaction.Commit()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Abort()
            End If
        Finally
            ' Dispose runs on both the commit path and the abort path; the Nothing check covers
            ' the case where StartTransaction itself throws.
            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
        End Try
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub GetInputParametersImplement(ByVal networkState As PipeNetworkState)

    End Sub
    '---------------------------------------------------------------------------- 
    Public Sub ApplyRule()
        ' Exceptions from this hook reach the caller, unlike in the two parameter phases.
        ApplyRuleImplement(Utilities.GetNetworkState())
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub ApplyRuleImplement(ByVal networkState As PipeNetworkState)

    End Sub
    '---------------------------------------------------------------------------- 
    Public Sub ValidateRule()
        ValidateRuleImplement(Utilities.GetNetworkState())
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub ValidateRuleImplement(ByVal networkState As PipeNetworkState)

    End Sub
    '---------------------------------------------------------------------------- 
    Public Sub GetOutputParameters()
        Dim transaction As Transaction = Nothing
        '-------------------------------------------------------------------------
        Try
            transaction = StartTransaction()
            GetOutputParametersImplement(Utilities.GetNetworkState())
            transaction.Commit()
        Catch ex As Exception
            If transaction IsNot Nothing Then
                transaction.Abort()
            End If
        Finally
            If transaction IsNot Nothing Then
                transaction.Dispose()
            End If
        End Try
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub GetOutputParametersImplement(ByVal networkState As PipeNetworkState)

    End Sub
    '---------------------------------------------------------------------------- 
    Protected Function StartTransaction() As Transaction

        ' The caller owns the returned transaction and must commit or abort it and then dispose
        ' it, as the two parameter phases do.
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim tm As TransactionManager = db.TransactionManager
        Dim myT As Transaction = tm.StartTransaction

        Return myT

    End Function
End Class
