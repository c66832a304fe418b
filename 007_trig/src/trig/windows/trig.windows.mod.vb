' Declares an enumeration of seven modes, numbered zero through six in order.
Namespace trig.windows

    Public Enum TTextValidationMode
        ''' <summary>
        ''' Value zero, so an unassigned variable of this type holds it.
        ''' </summary>
        VmNone
        VmDefault
        VmDecimal
        VmInteger
        VmDate
        VmTime
        VmDateTime
    End Enum
End Namespace
