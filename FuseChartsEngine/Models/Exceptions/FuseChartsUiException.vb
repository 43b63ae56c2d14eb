Namespace Models.Exceptions
    ''' <summary>
    ''' Caption and Severity are set only by the constructor and are exposed read-only, so they
    ''' cannot change after the exception is thrown.
    ''' </summary>
    Public Class FuseChartsUiException
        Inherits Exception

        Private _Caption As String
        Private _Severity As ExceptionSeverity
        Public ReadOnly Property Caption As String
            Get
                Return Me._Caption
            End Get
        End Property
        Public ReadOnly Property Severity As ExceptionSeverity
            Get
                Return Me._Severity
            End Get
        End Property
        Sub New(message As String, caption As String, severity As ExceptionSeverity)
            MyBase.New(message)
            Me._Caption = caption
            Me._Severity = severity
        End Sub

        ''' <summary>
        ''' Information is the only member and the enum's zero value, so every instance carries that
        ''' severity.
        ''' </summary>
        Public Enum ExceptionSeverity
            Information
        End Enum
    End Class
End Namespace
