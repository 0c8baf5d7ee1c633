Imports System.IO

Namespace My.Resources
    ''' <summary>
    ''' The default settings files, embedded from src/Resources under their file names.
    ''' </summary>
    Friend Module Resources
        ''' <summary>
        ''' Reads the whole embedded resource whose manifest name matches exactly. The text is
        ''' decoded as UTF-8 unless a byte order mark says otherwise. An unknown name gives a null
        ''' stream, which the StreamReader constructor rejects by throwing.
        ''' </summary>
        Private Function ReadText(name As String) As String
            Using reader As New StreamReader(GetType(Resources).Assembly.GetManifestResourceStream(name))
                Return reader.ReadToEnd()
            End Using
        End Function

        ''' <summary>
        ''' Each get reads the resource afresh with no caching, so a caller that needs the text more
        ''' than once can keep the returned string.
        ''' </summary>
        Friend ReadOnly Property GeneralSettings As String
            Get
                Return ReadText("GeneralSettings")
            End Get
        End Property

        Friend ReadOnly Property DataBaseSettings As String
            Get
                Return ReadText("DataBaseSettings")
            End Get
        End Property

        Friend ReadOnly Property TransportRule As String
            Get
                Return ReadText("TransportRule")
            End Get
        End Property

        Friend ReadOnly Property MachineInforSettings As String
            Get
                Return ReadText("MachineInforSettings")
            End Get
        End Property
    End Module
End Namespace
