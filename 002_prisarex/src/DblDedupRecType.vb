''' <summary>
''' Undefined is zero, so an unassigned value reads as Undefined. The value is stored in the
''' rtype columns: 1 heads a group, 2 is a member of a group, 3 a record on its own. Both
''' features' names stand for the value they share.
''' </summary>
Public Enum DblDedupRecType
    Undefined = 0
    GroupRef = 1
    GroupItem = 2
    SingleRecord = 3

    ' group head: the referent of the in-file groups, the record with candidates of the
    ' reference-file feature
    Principal = GroupRef
    Referent = GroupRef
    Group = GroupRef
    Groupe = GroupRef
    Header = GroupRef
    Doublon = GroupRef

    ' group member: a regrouped record, or a candidate from the reference file
    Regroupé = GroupItem
    Detail = GroupItem
    DataRec = GroupItem
    Record = GroupItem
    Item = GroupItem
    DeDup = GroupItem

    ' a record in no group
    Simple = SingleRecord
    Unique = SingleRecord
    Ddbl = SingleRecord
End Enum
