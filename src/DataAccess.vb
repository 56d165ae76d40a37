' Wraps ADO.NET calls for a small order workflow: filling typed Customers and Products datasets
' from stored procedures, inserting an order header with one detail row, decrementing product
' stock, and a randomized credit-card check. Callers supply the SqlConnection, and the order and
' inventory methods need it already open. Those methods each have an overload that takes a
' SqlTransaction, so a caller can commit or roll back the order insert and the stock change
' together. Private setup helpers build each command, and the public methods dispose the commands
' they create before returning or rethrowing.
Option Strict On

Imports System
Imports System.EnterpriseServices
Imports System.Data.SqlClient


Public Class DataAccess


    ''' <summary>
    ''' Fills the Customers table of the typed dataset and leaves the connection closed afterwards,
    ''' whether or not it was open on entry.
    ''' </summary>
    Public Sub getCustomers(ByRef conn As SqlConnection, ByRef customerDS As Customers)
        Dim custDataAdapter As New SqlDataAdapter("GetCustomers_sp", conn)

        Try
            With custDataAdapter
                ' Maps the adapter's default result-set name "Table" onto the dataset's Customers
                ' table, so Fill loads rows there instead of adding a new table called "Table".
                If Not .TableMappings.Contains("Table") Then
                    .TableMappings.Add("Table", customerDS.Customers.TableName)
                End If

                .Fill(customerDS)

                conn.Close()
                .Dispose()
            End With

        Finally
            ' Runs on both the success and error paths, so an exception from Fill still leaves the
            ' connection closed.
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If

            If Not custDataAdapter Is Nothing Then
                custDataAdapter.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Uses the same pattern as getCustomers, loading the Products table through GetProducts_sp.
    ''' </summary>
    Public Sub getProducts(ByRef conn As SqlConnection, ByRef productDS As Products)
        Dim prodDataAdapter As New SqlDataAdapter("GetProducts_sp", conn)

        Try
            With prodDataAdapter
                If Not .TableMappings.Contains("Table") Then
                    .TableMappings.Add("Table", productDS.Products.TableName)
                End If

                .Fill(productDS)

                conn.Close()
                .Dispose()
            End With

        Finally
            If conn.State = ConnectionState.Open Then
                conn.Close()
            End If

            If Not prodDataAdapter Is Nothing Then
                prodDataAdapter.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Inserts an order header, then its single detail line, with no transaction attached, so each
    ''' insert stands on its own.
    ''' </summary>
    Public Function newOrder(ByRef conn As SqlConnection, ByVal customerID As String, _
    ByVal productID As Integer, ByVal requestedQty As Integer, ByVal unitPrice As Double, _
    ByVal discount As Double) As Boolean

        Dim insertOrderCmd As SqlCommand
        Dim insertNewOrderDetailCmd As SqlCommand
        Dim newOrderID As Integer
        Dim retVal As Boolean = True

        Try

            insertOrderCmd = setupNewOrderCommand(conn, customerID)

            With insertOrderCmd
                .ExecuteNonQuery()
                ' The output parameter is readable only after ExecuteNonQuery; the new order ID
                ' becomes the key for the detail row, which is why the header must be inserted
                ' first.
                newOrderID = CInt(.Parameters("@iOrderID").Value)
            End With

            insertNewOrderDetailCmd = setupNewOrderDetailCommand(conn, newOrderID, productID, _
                unitPrice, requestedQty, discount)

            insertNewOrderDetailCmd.ExecuteNonQuery()

        Catch Except As Exception
            ' The exception is rethrown once the Finally block has disposed the commands, so
            ' callers see the error rather than a False result.
            retVal = False
            Throw (Except)

        Finally

            If Not insertOrderCmd Is Nothing Then
                insertOrderCmd.Dispose()
            End If

            If Not insertNewOrderDetailCmd Is Nothing Then
                insertNewOrderDetailCmd.Dispose()
            End If

            newOrder = retVal

        End Try


    End Function
    ''' <summary>
    ''' Enlists both commands in trans, which must belong to conn, so the caller decides whether the
    ''' header and detail commit or roll back together.
    ''' </summary>
    Public Function newOrder(ByRef conn As SqlConnection, ByRef trans As SqlTransaction, _
    ByVal customerID As String, ByVal productID As Integer, ByVal requestedQty As Integer, _
    ByVal unitPrice As Double, ByVal discount As Double) As Boolean

        Dim insertOrderCmd As SqlCommand
        Dim insertNewOrderDetailCmd As SqlCommand
        Dim newOrderID As Integer
        Dim retVal As Boolean = True

        Try

            insertOrderCmd = setupNewOrderCommand(conn, customerID)

            With insertOrderCmd
                .Transaction = trans
                .ExecuteNonQuery()
                newOrderID = CInt(.Parameters("@iOrderID").Value)
            End With

            insertNewOrderDetailCmd = setupNewOrderDetailCommand(conn, newOrderID, productID, _
                unitPrice, requestedQty, discount)

            With insertNewOrderDetailCmd
                .Transaction = trans
                .ExecuteNonQuery()
            End With


        Catch Except As Exception
            retVal = False
            Throw (Except)

        Finally

            If Not insertOrderCmd Is Nothing Then
                insertOrderCmd.Dispose()
            End If

            If Not insertNewOrderDetailCmd Is Nothing Then
                insertNewOrderDetailCmd.Dispose()
            End If

            newOrder = retVal

        End Try


    End Function
    ''' <summary>
    ''' Decrements stock for one product outside any transaction and returns True when the update
    ''' runs.
    ''' </summary>
    Public Function adjustInventory(ByRef conn As SqlConnection, ByVal requestedQty As Integer, _
    ByVal productID As Integer) As Boolean
        Dim inventoryCmd As SqlCommand
        Dim retVal As Boolean = True

        Try
            inventoryCmd = setupInventoryCommand(conn, requestedQty, productID)
            inventoryCmd.ExecuteNonQuery()

        Catch Except As Exception
            retVal = False
            Throw (Except)

        Finally

            If Not inventoryCmd Is Nothing Then
                inventoryCmd.Dispose()
            End If

            adjustInventory = retVal

        End Try

    End Function
    ''' <summary>
    ''' Runs the same update inside the caller's transaction, so it can be rolled back together with
    ''' a newOrder call made under the same trans.
    ''' </summary>
    Public Function adjustInventory(ByRef conn As SqlConnection, ByRef trans As SqlTransaction, _
    ByVal requestedQty As Integer, _
    ByVal productID As Integer) As Boolean

        Dim inventoryCmd As SqlCommand
        Dim retVal As Boolean = True

        Try
            inventoryCmd = setupInventoryCommand(conn, requestedQty, productID)
            inventoryCmd.Transaction = trans
            inventoryCmd.ExecuteNonQuery()


        Catch Except As Exception
            retVal = False
            Throw (Except)

        Finally

            If Not inventoryCmd Is Nothing Then
                inventoryCmd.Dispose()
            End If

            adjustInventory = retVal

        End Try
    End Function
    ''' <summary>
    ''' Simulates approval by seeding Random from the current millisecond and drawing from 0 to 8
    ''' inclusive, since the upper bound of Next is exclusive. Values 0 through 6 approve, so about
    ''' 7 in 9 calls return True.
    ''' </summary>
    Public Function checkCreditCard() As Boolean
        Dim rndObj As New Random(System.DateTime.Now.Millisecond)
        Dim intNum As Integer

        intNum = rndObj.Next(0, 9)

        If intNum < 7 Then
            checkCreditCard = True
        Else
            checkCreditCard = False
        End If


    End Function
    Private Function setupNewOrderCommand(ByRef conn As SqlConnection, _
        ByVal customerID As String) As SqlCommand
        Dim command As New SqlCommand("InsertOrder_sp", conn)
        With command
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@iOrderID", SqlDbType.BigInt)
            .Parameters("@iOrderID").Direction = ParameterDirection.Output
            ' The name-and-value Add overload infers the SQL type from the String value.
            .Parameters.Add("@cCustomerID", customerID)
        End With
        Return command


    End Function
    Private Function setupNewOrderDetailCommand(ByRef conn As SqlConnection, _
    ByVal newOrderID As Integer, ByVal productID As Integer, ByVal unitPrice As Double, ByVal requestedQty As Integer, _
    ByVal discount As Double) As SqlCommand
        ' Each value is boxed with CObj so the name-and-value Add overload is chosen, and SQL
        ' types are inferred from the .NET values, with Double mapping to float.
        Dim command As New SqlCommand("AddNewDetail_sp", conn)
        With command
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add("@iOrderID", CObj(newOrderID))
            .Parameters.Add("@iProductID", CObj(productID))
            .Parameters.Add("@mnUnitPrice", CObj(unitPrice))
            .Parameters.Add("@iQuantity", CObj(requestedQty))
            .Parameters.Add("@fDiscount", CObj(discount))
        End With
        Return command

    End Function
    Private Function setupInventoryCommand(ByRef conn As SqlConnection, ByVal requestedQty As Integer, _
    ByVal productID As Integer) As SqlCommand

        Dim sqlString As String

        ' Parameterized update: with UnitsInStock at 10 and requestedQty 3, the row becomes 7. A
        ' ProductID that matches no row updates nothing and raises no error.
        sqlString = "UPDATE Products SET UnitsInStock = UnitsInStock - @requestedQty" & _
                    " WHERE ProductID = @productID"
        Dim command As New SqlCommand(sqlString, conn)
        command.Parameters.AddWithValue("@requestedQty", requestedQty)
        command.Parameters.AddWithValue("@productID", productID)
        setupInventoryCommand = command

    End Function

End Class
