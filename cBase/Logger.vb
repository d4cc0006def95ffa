''' <summary>
''' Appends timestamped lines to a log file beside the program, named after it (cERP01.log).
''' </summary>
Public Class Logger
    Private ReadOnly _path As String = Path.Combine(AppContext.BaseDirectory, AppDomain.CurrentDomain.FriendlyName & ".log")

    Public Sub Log(ByVal message As String)
        File.AppendAllText(_path, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & message & Environment.NewLine)
    End Sub

    Public Sub LogError(ByVal ex As Exception, ByVal where As String)
        Log("ERROR en " & where & ": " & ex.ToString())
    End Sub
End Class
