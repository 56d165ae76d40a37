' Example of a caller of the data tier:
' mono example/bin/Debug/net48/Example.exe "<connection string>" <customerID> <productID> <quantity>
Module Example

    Sub Main(args() As String)
        Dim data As New DataAccess()
        Dim conn As New SqlConnection(args(0))
        Dim productID As Integer = CInt(args(2))
        Dim quantity As Integer = CInt(args(3))
        Dim customers As New Customers()
        ' getCustomers is handed the connection while it is still closed; it is opened only later,
        ' for the transaction.
        data.getCustomers(conn, customers)
        For Each customer As DataRow In customers.Customers.Rows
            Console.WriteLine("Customer {0}: {1}", customer.ItemArray)
        Next
        Dim product As DataRow = ListProducts(data, conn, productID)

        Dim approved As Boolean = data.checkCreditCard()
        Console.WriteLine("Credit check approved: " & approved)
        If Not approved Then Return
        ' BeginTransaction needs an open connection, and newOrder and adjustInventory both run in
        ' this one transaction so that the order and the stock change commit or roll back
        ' together.
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        Try
            ' The unit price comes from the product row found by ListProducts, and the discount is
            ' 0.
            data.newOrder(conn, trans, args(1), productID, quantity, CDbl(product("UnitPrice")), 0)
            data.adjustInventory(conn, trans, quantity, productID)
            trans.Commit()
            Console.WriteLine("Order placed")
        Catch ex As SqlException
            ' Rolling back also undoes the new order when the inventory change fails, and the
            ' first server error gives the reason shown.
            trans.Rollback()
            Console.WriteLine("Order refused: " & ex.Errors(0).Message)
        End Try
        ListProducts(data, conn, productID)
    End Sub

    ' Lists the products with price and stock, and hands back the row of productID.
    Private Function ListProducts(data As DataAccess, conn As SqlConnection, productID As Integer) As DataRow
        Dim products As New Products()
        data.getProducts(conn, products)
        For Each product As DataRow In products.Products.Rows
            Console.WriteLine("Product {0}: {1}, {2} each, {3} in stock", product.ItemArray)
            ' The loop does not stop at a match, so the last matching row is returned, and Nothing
            ' when no row matches.
            If CInt(product("ProductID")) = productID Then ListProducts = product
        Next
    End Function

End Module
