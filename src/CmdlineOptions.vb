''' <summary>
''' Holds a function name and a string array of files as settable properties.
''' </summary>
Public Class CmdlineOptions

    Public Property [function] As String

    Public Property files As String()

End Class
