''' <summary>
''' Nom to Cedex run 1 to 10; Email is 20, NPAI 50, Décédé 51.
''' </summary>
Public Enum DblFieldId
    Undefined = 0
    Nom = 1
    Prénom
    Civilité
    Adr1
    Adr2
    Adr3
    CodePostal
    Ville
    Pays
    Cedex
    Email = 20
    NPAI = 50
    Décédé
End Enum
