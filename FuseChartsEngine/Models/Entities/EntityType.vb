Namespace Models.Entities

''' <summary>
''' Members take implicit values from 0, so Individual is 0 and CorporateAgent is 6; inserting or
''' reordering members shifts every later integer.
''' </summary>
Public Enum EntityType
    Individual
    Company
    Trust
    TrusteeCompany
    Partnership
    Superfund
    CorporateAgent
End Enum

End Namespace
