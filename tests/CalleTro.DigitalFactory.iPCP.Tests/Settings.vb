''' <summary>
''' Points the program's roaming folder at a fresh temporary folder before the program first reads
''' it, and empties the settings folder for each test.
''' </summary>
Public Module Settings
    Public ReadOnly Roaming As String = CreateRoaming()

    Public ReadOnly Property Folder As String
        Get
            Return Path.Combine(Roaming, "CalleTro", "DigitalFactory")
        End Get
    End Property

    Private Function CreateRoaming() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "ipcp-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", dir)
        Return dir
    End Function

    ''' <summary>Removes every settings file, so each reader starts from its shipped default.</summary>
    Public Sub Reset()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Write(fileName As String, json As String)
        File.WriteAllText(Path.Combine(Folder, fileName), json)
    End Sub

    Public Function Read(fileName As String) As String
        Return File.ReadAllText(Path.Combine(Folder, fileName))
    End Function
End Module
