' Each test has its own SQL Server stand-in with a fresh seeded database (stubs/Seed.sql).
Public Class DataAccessTests

    ''' <summary>
    ''' Port 0 lets the listener take any free port, and xUnit builds a new class instance, and so a
    ''' new server, for each test.
    ''' </summary>
    Private ReadOnly server As New SqlServerStandIn.Server(0)
    Private ReadOnly data As New DataAccess()
    Private conn As New SqlConnection("Server=127.0.0.1," & server.Port & ";User ID=sa;Password=x")

    Private Function OrderLines() As DataRowCollection
        Dim table As New DataTable()
        ' The LEFT JOIN keeps an order that has no detail row, so the row count counts orders, and
        ' such a row has null detail columns.
        Call New SqlDataAdapter("SELECT o.CustomerID, d.ProductID, d.UnitPrice, d.Quantity, d.Discount" & _
            " FROM Orders o LEFT JOIN [Order Details] d ON d.OrderID = o.OrderID", conn.ConnectionString).Fill(table)
        Return table.Rows
    End Function

    Private Function Stock() As Long()
        Dim products As New Products()
        data.getProducts(conn, products)
        ' Gives the stock of each product in row order; the seeded rows give 100 for product 1 and
        ' 12 for product 2, as the assertions expect.
        Return products.Products.Select().Select(Function(row) CLng(row("UnitsInStock"))).ToArray()
    End Function

    <Fact>
    Public Sub CustomersAreListedAndConnectionClosed()
        Dim customers As New Customers()
        conn.Open()
        data.getCustomers(conn, customers)
        ' getCustomers closes the connection even when the caller opened it.
        Assert.Equal(ConnectionState.Closed, conn.State)
        Assert.Equal({"BLUE2", "Bluebird Stores"}, customers.Customers.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub ProductsAreListedWithPriceAndStock()
        Dim products As New Products()
        data.getProducts(conn, products)
        Assert.Equal({2L, "Oak shelf", 40.25, 12L}, products.Products.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub NewOrderAddsHeaderAndDetail()
        conn.Open()
        Assert.True(data.newOrder(conn, "BLUE2", 2, 3, 40.25, 0.1))
        Assert.Equal({"BLUE2", 2L, 40.25, 3L, 0.1}, OrderLines()(0).ItemArray)
    End Sub

    <Theory, InlineData(1, 95L), InlineData(99, 100L)>
    Public Sub AdjustInventoryTakesStockOffThatProductOnly(productID As Integer, stockLeft As Long)
        conn.Open()
        ' Product 99 does not exist, yet the call still returns True and stock stays at 100; for
        ' product 1, 100 minus 5 leaves 95.
        Assert.True(data.adjustInventory(conn, 5, productID))
        Assert.Equal({stockLeft, 12L}, Stock())
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub OrderAndStockChangeStandOrFallWithTransaction(commit As Boolean)
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        Assert.True(data.newOrder(conn, trans, "ACME1", 1, 4, 2.5, 0))
        Assert.True(data.adjustInventory(conn, trans, 4, 1))
        If commit Then trans.Commit() Else trans.Rollback()
        Assert.Equal(If(commit, 1, 0), OrderLines().Count)
        ' Commit leaves 100 - 4 = 96 units of product 1, and rollback restores 100.
        Assert.Equal({If(commit, 96L, 100L), 12L}, Stock())
    End Sub

    <Theory, InlineData(True), InlineData(False)>
    Public Sub NewOrderForUnknownCustomerRaisesSqlException(inTransaction As Boolean)
        conn.Open()
        If inTransaction Then
            Dim trans As SqlTransaction = conn.BeginTransaction()
            Assert.Throws(Of SqlException)(Function() data.newOrder(conn, trans, "NOONE", 1, 1, 2.5, 0))
            trans.Rollback()
        Else
            Assert.Throws(Of SqlException)(Function() data.newOrder(conn, "NOONE", 1, 1, 2.5, 0))
        End If
        ' No order may remain, whether the failed call ran inside a rolled-back transaction or on
        ' its own.
        Assert.Equal(0, OrderLines().Count)
    End Sub

    <Fact>
    Public Sub CreditCheckApprovesSomeAndDeclinesSome()
        Dim answers As New HashSet(Of Boolean)
        For i As Integer = 1 To 200
            answers.Add(data.checkCreditCard())
            Threading.Thread.Sleep(2)
        Next
        ' Two distinct answers means at least one approval and one decline among the 200 calls.
        Assert.Equal(2, answers.Count)
    End Sub

End Class
