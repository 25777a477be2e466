Namespace My.Resources

    ''' <summary>
    ''' The project's icons, embedded from My/Resources; the art is missing, so both are blank
    ''' placeholders.
    ''' </summary>
    <HideModuleName()>
    Friend Module Resources

        Friend ReadOnly Property velredex As Icon
            Get
                Return GetIcon("velredex")
            End Get
        End Property

        Friend ReadOnly Property icon As Icon
            Get
                Return GetIcon("icon")
            End Get
        End Property

        Private Function GetIcon(name As String) As Icon
            Using stream = GetType(Resources).Assembly.GetManifestResourceStream("QuabeDor." & name & ".ico")
                Return New Icon(stream)
            End Using
        End Function
    End Module
End Namespace
