' Stand-in for System.Transactions.TransactionScope, compiled into STLWinSvc only when not on
' Windows. Under Mono an SqlConnection enlisted in a TransactionScope throws after the server has
' committed (Close after Complete: "The current TransactionScope is already complete"; Dispose: a
' TransactionAbortedException from SqlDelegatedTransaction), so the sync log would answer an error
' on good input. Standing in the root namespace, it takes precedence over SQL.vb's
' Imports System.Transactions. It opens no ambient transaction: the single INSERT commits by itself.
Public Class TransactionScope
    Implements IDisposable

    Public Sub Complete()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
