''' <summary>
''' DataSet with one Products table, made on construction, that getProducts fills.
''' </summary>
Public Class Products
    Inherits DataSet

    Public ReadOnly Property Products As DataTable = Tables.Add("Products")

End Class
