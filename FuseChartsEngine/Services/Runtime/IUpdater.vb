Namespace Services.Runtime

Public Interface IUpdater

    Function CheckForUpdate() As UpdaterModel

    ''' <summary>
    ''' Takes the UpdaterModel that CheckForUpdate returns, so the check comes first; it also takes
    ''' parentExePath.
    ''' </summary>
    Sub PerformUpdate(updateModel As UpdaterModel, parentExePath As String)

End Interface

End Namespace
