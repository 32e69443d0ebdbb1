Namespace My.Resources

    ''' <summary>
    ''' The project's resources, embedded under their names by the .vbproj.
    ''' </summary>
    Friend Module Resources

        ''' <summary>The ribbon XML (ribbon.xml) that connect.GetCustomUI hands to Excel.</summary>
        Friend ReadOnly Property ribbon() As String
            Get
                Using oReader As New IO.StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("ribbon"))
                    Return oReader.ReadToEnd()
                End Using
            End Get
        End Property
    End Module
End Namespace
