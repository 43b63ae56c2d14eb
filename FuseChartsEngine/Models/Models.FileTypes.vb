Namespace Models
''' <summary>
''' The values are powers of two, so members combine; for example, Pdf Or Png equals 6.
''' </summary>
<Flags()>
Public Enum FileTypes
    FuseChart = 1
    ''' <summary>Export to PDF</summary>
    Pdf = 2
    ''' <summary>Export to PNG</summary>
    Png = 4
End Enum
End Namespace
