''' <summary>
''' DataSet with one Customers table, made on construction, that getCustomers fills.
''' </summary>
Public Class Customers
    Inherits DataSet

    Public ReadOnly Property Customers As DataTable = Tables.Add("Customers")

End Class
