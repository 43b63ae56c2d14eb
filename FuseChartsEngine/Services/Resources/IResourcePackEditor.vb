Imports FuseChartsEngine.Models.Resources

Namespace Services.Resources

Public Interface IResourcePackEditor

    ''' <summary>
    ''' ShowDialog returns nothing, so this read-only Pack property is where the edited result can
    ''' be read.
    ''' </summary>
    ReadOnly Property Pack As ResourcePack

    Sub ShowDialog(resourcePack As ResourcePack)

End Interface

End Namespace
