' Stand-in for the maker's CalleTro.Common library (not served by any registry): DirectoryHelper.
Public Class DirectoryHelper
    ''' <summary>The user's roaming application-data folder.</summary>
    Public Shared Function getFolderPath_Roaming() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    End Function
End Class
