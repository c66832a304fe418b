''' <summary>
''' Values start at 1, so a zero-valued DblDbType matches no member. MSSQL is SqlServer.
''' </summary>
Public Enum DblDbType
    Jet = 1
    Ace = 2
    SqlServer = 3
    MSSQL = SqlServer
End Enum
