' Exposes the absolute locations of the application's JSON settings files as Uri values. Each
' joins the roaming folder from DirectoryHelper with a fixed three-part relative path. Callers
' such as GeneralSettings read LocalPath to get a plain file-system path.
Imports System.IO
Module ConfigFilePath

    ''' <summary>
    ''' All four files sit under the roaming folder in CalleTro\DigitalFactory; the paths are built
    ''' once, when this module is first used.
    ''' </summary>
    Public GeneralSettingsPath As Uri = New Uri(Path.Combine(CalleTro.Common.DirectoryHelper.getFolderPath_Roaming(),
                                                             String.Format("{0}\{1}\{2}", "CalleTro", "DigitalFactory", "GeneralSettings.json")))

    ''' <summary>
    ''' New Uri(String) throws UriFormatException if the combined path is not absolute.
    ''' </summary>
    Public comConfigPath As Uri = New Uri(Path.Combine(CalleTro.Common.DirectoryHelper.getFolderPath_Roaming(),
                                                       String.Format("{0}\{1}\{2}", "CalleTro", "DigitalFactory", "comConfig.json")))


    ''' <summary>
    ''' The field is named for monitor points, but the file it names is MachineInforSettings.json.
    ''' </summary>
    Public MonitorPointInforSettingsPath As Uri = New Uri(Path.Combine(CalleTro.Common.DirectoryHelper.getFolderPath_Roaming(),
                                                                       String.Format("{0}\{1}\{2}", "CalleTro", "DigitalFactory", "MachineInforSettings.json")))
    Public DataBaseInforSettingsPath As Uri = New Uri(Path.Combine(CalleTro.Common.DirectoryHelper.getFolderPath_Roaming(),
                                                                   String.Format("{0}\{1}\{2}", "CalleTro", "DigitalFactory", "DataBaseSettings.json")))
End Module
