''' <summary>
''' Values start at 1, so a zero-valued DblDbType matches no member.
''' </summary>
Public Enum DblDbType
    Jet = 1
    Ace = 2
    SqlServer = 3
End Enum
