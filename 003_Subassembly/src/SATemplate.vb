Imports Autodesk.Civil.Runtime
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Base class for subassemblies. Each public entry point gets the current corridor state and
''' passes it, inside a transaction, to an overridable Implement method, whose base version does
''' nothing.
''' </summary>
Public MustInherit Class SATemplate

    ''' <summary>
    ''' The example host calls the entry points as `GetLogicalNames`, `GetInputParameters`,
    ''' `GetOutputParameters`, then `Draw`. Each runs in its own transaction.
    ''' </summary>
    Public Sub GetLogicalNames()
        RunInTransaction(AddressOf GetLogicalNamesImplement)
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub GetLogicalNamesImplement(ByVal corridorState As CorridorState)

    End Sub
    '---------------------------------------------------------------------------- 
    Public Sub GetInputParameters()
        RunInTransaction(AddressOf GetInputParametersImplement)
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub GetInputParametersImplement(ByVal corridorState As CorridorState)

    End Sub
    '---------------------------------------------------------------------------- 
    Public Sub GetOutputParameters()
        RunInTransaction(AddressOf GetOutputParametersImplement)
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub GetOutputParametersImplement(ByVal corridorState As CorridorState)

    End Sub
    '---------------------------------------------------------------------------- 
    Public Sub Draw()
        RunInTransaction(AddressOf DrawImplement)
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Overridable Sub DrawImplement(ByVal corridorState As CorridorState)

    End Sub
    '---------------------------------------------------------------------------- 
    Private Sub RunInTransaction(ByVal implement As Action(Of CorridorState))
        ' Nothing until a transaction starts, so Catch and Finally can tell whether there is one
        ' to abort or dispose.
        Dim transaction As Transaction = Nothing
        '-------------------------------------------------------------------------
        Try
            ' If starting fails, the transaction stays Nothing and the exception ends in Catch
            ' with nothing to abort.
            transaction = StartTransaction()
            ' The state is read at call time, so `CorridorState.Current` must be set before any
            ' entry point runs.
            implement(CorridorState.Current)
            ' Commit happens only when the implement method returns normally.
            transaction.Commit()
        Catch ex As Exception
            ' Any exception aborts the transaction and ends here without being rethrown to the
            ' caller.
            If transaction IsNot Nothing Then
                transaction.Abort()
            End If
        Finally
            If transaction IsNot Nothing Then
                ' Dispose runs after either commit or abort.
                transaction.Dispose()
            End If
        End Try
    End Sub
    '---------------------------------------------------------------------------- 
    Protected Function StartTransaction() As Transaction

        ' Transactions are started on the working database.
        Dim db As Database = HostApplicationServices.WorkingDatabase
        ' The working database's transaction manager starts the transaction.
        Dim tm As TransactionManager = db.TransactionManager
        Dim myT As Transaction = tm.StartTransaction

        ' The caller owns the returned transaction and must commit or abort it and dispose it, as
        ' `RunInTransaction` does.
        Return myT

    End Function
End Class
