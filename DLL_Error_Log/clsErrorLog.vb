Imports System.IO

''' <summary>
''' Appends every caught error to Documents\.TCMA\ErrorLog.txt ($HOME/.TCMA/ErrorLog.txt under Mono).
''' </summary>
Public Class clsErrorLog
    Public Sub errLog(ByVal ex As Exception)
        Dim sDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), ".TCMA")

        Directory.CreateDirectory(sDir)
        File.AppendAllText(Path.Combine(sDir, "ErrorLog.txt"), Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
    End Sub
End Class
