Namespace My.Resources
    ''' <summary>The program's images and icon, embedded from the folder Resources (blank placeholders).</summary>
    Friend Module Resources
        ''' <summary>
        ''' Looks the stream up by the exact manifest name given, with no namespace prefix. A name
        ''' that isn't embedded gives Nothing, and building the Icon or Image from it then throws.
        ''' </summary>
        Private Function Embedded(name As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(name)
        End Function

        ''' <summary>
        ''' Each Get builds a new object from a new stream, so a caller that keeps one owns it.
        ''' </summary>
        Friend ReadOnly Property SpedV_Trans As Icon
            Get
                Return New Icon(Embedded("SpedV_Trans.ico"))
            End Get
        End Property

        Friend ReadOnly Property StartUpScreen As Image
            Get
                Return Image.FromStream(Embedded("StartUpScreen.png"))
            End Get
        End Property

        Friend ReadOnly Property MsgBox As Image
            Get
                Return Image.FromStream(Embedded("MsgBox.png"))
            End Get
        End Property
    End Module
End Namespace
