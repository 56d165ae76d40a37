Imports Xunit
Imports InventoryTransactionDataAccess.DataAccess

Public Class DataAccessTests

    <Fact>
    Public Sub CreditCheckApprovesSomeAndDeclinesSome()
        Dim answers As New HashSet(Of Boolean)
        For i As Integer = 1 To 200
            answers.Add(New DataAccess().checkCreditCard())
            Threading.Thread.Sleep(2)
        Next
        Assert.Equal(2, answers.Count)
    End Sub

End Class
