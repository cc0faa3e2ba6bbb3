''' <summary>Product codes as PRODUCTCODE holds them; TAC is the distribution product (DE), the only
''' one whose main database rows carry APN_DB_NAME.</summary>
Public Enum products
    TAC = 1
End Enum
