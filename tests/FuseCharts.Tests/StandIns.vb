''' <summary>
''' Where the tests find the stand-ins that run-tests.sh starts.
''' </summary>
Public Module StandIns
    Public Const ServerUrl As String = "http://127.0.0.1:8765"
    Public Const ApsConnectionString As String = "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=aps_dsql;Uid=aps;Pwd=aps;"
End Module
