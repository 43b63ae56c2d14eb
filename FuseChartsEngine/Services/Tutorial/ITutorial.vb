Namespace Services.Tutorial

Public Interface ITutorial

    ''' <summary>
    ''' Run takes no arguments and returns no result to its caller.
    ''' </summary>
    Sub Run()

End Interface

End Namespace
