Namespace Models.Visualisation

''' <summary>
''' Square is 0, so an unset LineMode field defaults to Square rather than Direct.
''' </summary>
Public Enum LineMode
    Square
    Direct
End Enum

End Namespace
