Namespace My.Resources

    ''' <summary>
    ''' The items packed into the setup, embedded under their names by the .vbproj: xCELLencrypt
    ''' (the add-in DLL), Eula, license_trial, extensibility and Microsoft_Office_Interop_Excel.
    ''' </summary>
    Friend Module Resources

        ''' <summary>The item's bytes, or Nothing when the setup holds no such item.</summary>
        Friend Function GetItem(ByVal sName As String) As Byte()
            Using oStream As IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream(sName)
                If oStream Is Nothing Then Return Nothing
                Using ms As New IO.MemoryStream
                    oStream.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

        ''' <summary>The item as UTF-8 text.</summary>
        Friend Function GetItemString(ByVal sName As String) As String
            Return Text.Encoding.UTF8.GetString(GetItem(sName))
        End Function
    End Module
End Namespace
