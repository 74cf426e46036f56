''' <summary>
''' Checks that a query created inside a transaction is dropped on rollback and kept on commit. Both
''' calls also clear mbIsTransactionOn.
''' </summary>
Public Class TransactionTests
    Inherits DbTest

    Private Shared Sub CreateQuery(ByVal psSubject As String)
        Dim loQuery As New VMsgQuery With {.Subject = psSubject}
        loQuery.CreateQuery()
        ' Creating a query leaves a transaction open, which the caller must commit or roll back.
        Assert.True(ModVariables.mbIsTransactionOn)
    End Sub

    <Fact>
    Public Sub CreateIsKeptOnCommitAndGoneOnRollback()
        Assert.True(clsMsgCommon.BeginTransaction())
        CreateQuery("Rolled back")
        clsMsgCommon.RollBackTransaction(ModVariables.mbIsTransactionOn)
        Assert.False(ModVariables.mbIsTransactionOn)
        Assert.Equal(0, Count("Message", "1 = 1"))

        CreateQuery("Committed")
        clsMsgCommon.CommitTransaction(ModVariables.mbIsTransactionOn)
        Assert.False(ModVariables.mbIsTransactionOn)
        ' A rollback after the commit must leave the committed row in place.
        clsMsgCommon.RollBackTransaction(True)
        Assert.Equal({"Committed"}, Sql("SELECT Subject FROM Message").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal(1, Count("Message$Query", "1 = 1"))
        Assert.Equal({"1", "0"}, {clsMsgCommon.GetBoolVal(True), clsMsgCommon.GetBoolVal(False)})
    End Sub
End Class
