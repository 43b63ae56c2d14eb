Imports System.Data.Odbc

Namespace Services.DataSources

Public Interface IOdbcConnectionProvider

    ''' <summary>
    ''' Returns a System.Data.Odbc connection built for the given connection string; whether it is
    ''' already open is up to the implementation.
    ''' </summary>
    Function GetConnection(connectionString As String) As OdbcConnection

End Interface

End Namespace
