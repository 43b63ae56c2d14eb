Namespace Services.Runtime

Public Interface IAssemblyHelper

    ''' <summary>
    ''' Returns System.Version, so results can be compared with the standard Version comparison
    ''' operators.
    ''' </summary>
    Function GetVersion() As Version

End Interface

End Namespace
