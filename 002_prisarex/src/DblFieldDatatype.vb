''' <summary>
''' Undefined is zero; Integer and Double are bracketed because they are keywords. The other
''' names stand for the value they share; Boolean has its own.
''' </summary>
Public Enum DblFieldDatatype
    Undefined = 0
    Text = 1
    [Integer] = 2
    [Double] = 3
    DateTime = 4

    Unknown = Undefined
    Invalid = Undefined
    [String] = Text
    Str = Text
    Number = [Integer]
    [Decimal] = [Double]
    [Date] = DateTime
    [Boolean] = 5
End Enum
