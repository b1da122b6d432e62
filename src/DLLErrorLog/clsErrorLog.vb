Public Class clsErrorLog

    ''' <summary>
    ''' The log file, error.log in the folder of the program that loads the library.
    ''' </summary>
    Private ReadOnly msLogFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "error.log")

    ''' <summary>
    ''' Appends the time, the caller's text and the exception to the log file.
    ''' </summary>
    Public Sub errLog(ByVal ex As Exception, ByVal sText As String)
        System.IO.File.AppendAllText(msLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & sText & vbTab & ex.ToString & vbCrLf)
    End Sub

End Class
