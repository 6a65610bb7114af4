Public Class cDebugTrace

    Enum eLogType
        Console
        File
    End Enum
    Private Shared _LogType As eLogType = eLogType.Console

    Public Shared ReadOnly Property LogType As eLogType
        Get
            Return _LogType
        End Get
    End Property

    Public Shared Function InitLog() As Boolean
        _LogType = eLogType.Console
        Return True
    End Function

    Private Shared _FilePath As String

    ''' <summary>
    ''' Switches the log to the file, appending, once it is known to be writable; otherwise the log
    ''' stays as it was and False is returned.
    ''' </summary>
    Public Shared Function InitLog(FilePath As String) As Boolean
        Try
            IO.File.AppendAllText(FilePath, "")
        Catch ex As Exception
            Return False
        End Try
        _FilePath = FilePath
        _LogType = eLogType.File
        Return True
    End Function

    ''' <summary>
    ''' Calls to this are compiled away unless DEBUG is defined, so argument expressions are not
    ''' evaluated in release builds either.
    ''' </summary>
    <Conditional("DEBUG")>
    Public Shared Sub WriteLine(Text As String, Optional Header As Boolean = True, Optional Pre As Boolean = False, Optional Post As Boolean = False)
        Dim Output As IO.TextWriter = Console.Out
        If LogType = eLogType.File Then Output = New IO.StreamWriter(_FilePath, True)
        Try
            If Pre Then Output.WriteLine("")
            If Header Then
                ' HH gives a 24-hour clock, and the stamp uses local time rather than UTC.
                Output.WriteLine(String.Format("{0} :: {1}", DateTime.Now.ToString("yyyy-MM-dd @ HH:mm:ss"), Text))
            Else
                Output.WriteLine(Text)
            End If
            If Post Then Output.WriteLine("")
        Finally
            If LogType = eLogType.File Then Output.Dispose()
        End Try

    End Sub


End Class
