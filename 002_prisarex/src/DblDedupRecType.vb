''' <summary>
''' Undefined is zero, so an unassigned value reads as Undefined.
''' </summary>
Public Enum DblDedupRecType
    Undefined = 0
    GroupRef = 1
    GroupItem = 2
    SingleRecord = 3
End Enum
