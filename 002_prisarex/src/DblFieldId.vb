''' <summary>
''' Nom to Cedex run 1 to 10; Email is 20, NPAI 50, Décédé 51. The other names the callers use
''' for these fields stand for the same value. Fields with no counterpart here take values of
''' their own: 11 to 18, below 31 so that their bit fits the in_fields and uc_fields flags, and
''' from 52 on the ids of the product-catalogue grid layout.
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

    None = Undefined
    Unknown = Undefined
    Name = Nom
    Prenom = Prénom
    FirstName = Prénom
    CIVILITE = Civilité
    Civility = Civilité
    Adresse1 = Adr1
    Adresse2 = Adr2
    Adresse3 = Adr3
    CP = CodePostal
    CPostal = CodePostal
    c8_postal_code = CodePostal
    City = Ville
    c10_city = Ville
    CP_Cedex = Cedex

    Résidence = 11
    CategorieSocioProfessionnelle = 12
    NumeroContrat = 13
    DIsCompany = 14
    DIsIndividual = 15
    DNoDb = 16
    RefCount = 17
    ChampInspect = 18

    Reference = 52
    CodeArticle
    CodeCategorie
    CodeGroupe
    NomCommercial
    CodeExterne
    NoSerie
    [Date]
    Emplacement
    Cout
    CodeFournisseur
    Quantite
    Prix
End Enum
