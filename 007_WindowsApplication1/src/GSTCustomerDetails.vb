''' <summary>One input parameter of a stored procedure call (name, value, SQL type), as
''' receivecustomergst passes them to classConnection.ExecuteStoredProcedure.</summary>
Public Class GSTCustomerDetails
    Public Property Key As String
    Public Property Value As Object
    Public Property Type As SqlDbType
End Class
