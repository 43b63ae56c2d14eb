Imports FuseChartsEngine.Models.DataSource

Namespace Services.DataSources

Public Interface IGroupSelectorWindow

    ''' <summary>
    ''' Takes groups in the form IDataSource.GetGroups returns and gives back a single Group, the
    ''' argument IDataSource.GetEntities expects.
    ''' </summary>
    Function ShowDialog(groups As IList(Of Group)) As Group

End Interface

End Namespace
