' Options read from LaunchOptions.xml: an optional license key and a shortcut choice.
Imports System.Xml.Serialization

Public Class LaunchOptions

    Public Enum ShortcutOptions
        None
        Create
    End Enum

    Property LicenseKey As String

    ''' <summary>
    ''' Defaults to Create, so XML that omits this element still yields Create.
    ''' </summary>
    Property Shortcuts As ShortcutOptions = ShortcutOptions.Create

End Class
