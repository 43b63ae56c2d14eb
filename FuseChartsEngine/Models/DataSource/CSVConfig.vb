Imports System.Runtime.Serialization

Namespace Models.DataSource
    <DataContract()>
    Public Class CSVConfig
        Inherits DataSourceConfig

        ''' <summary>
        ''' Passing CSV to the base constructor fixes Type and creates a new Id. Every Heading
        ''' property stays Nothing until it is set separately.
        ''' </summary>
        Sub New(dataSourceName As String, pathname As String)
            MyBase.New(dataSourceName, DataSourceType.CSV)
            Me.Pathname = pathname
        End Sub
        <DataMember()>
        Public Property Pathname As String

        <DataMember()>
        Public Property NameHeading As String

        <DataMember()>
        Public Property EntityTypeHeading As String

        <DataMember()>
        Public Property ABNHeading As String

        <DataMember()>
        Public Property ACNHeading As String

        <DataMember()>
        Public Property DOBHeading As String
    End Class
End Namespace
