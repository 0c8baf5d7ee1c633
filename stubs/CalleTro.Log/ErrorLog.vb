' Stand-in for the maker's CalleTro.Log library (not served by any registry): ErrorLog.
Imports System.IO

Public Class ErrorLog
    ''' <summary>Appends one dated line to ErrorLog.txt beside the running program.</summary>
    Public Shared Sub WriteErrorLog(code As String, message As String, product As String)
        Dim line = String.Format("{0:yyyy-MM-dd HH:mm:ss}	{1}	{2}	{3}", Now, product, code, message)
        SyncLock GetType(ErrorLog)
            File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ErrorLog.txt"), line & Environment.NewLine)
        End SyncLock
    End Sub
End Class
