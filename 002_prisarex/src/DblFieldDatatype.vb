''' <summary>
''' Undefined is zero; Integer and Double are bracketed because they are keywords.
''' </summary>
Public Enum DblFieldDatatype
    Undefined = 0
    Text = 1
    [Integer] = 2
    [Double] = 3
    DateTime = 4
End Enum
