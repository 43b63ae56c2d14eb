Namespace Models.Visualisation

''' <summary>
''' Explicit values pin each member's integer, so reordering members leaves Normal at 0, Dotted at 1
''' and Bold at 2.
''' </summary>
Public Enum LineType
    Normal = 0
    Dotted = 1
    Bold = 2
End Enum

End Namespace
