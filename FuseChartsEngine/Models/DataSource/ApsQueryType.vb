Namespace Models.DataSource
''' <summary>
''' Lists the two Aps query kinds: by debtor or by family group.
''' </summary>
Public Enum ApsQueryType
    Debtor
    FamilyGroup
End Enum
End Namespace
