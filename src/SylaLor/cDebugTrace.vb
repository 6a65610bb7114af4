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
        Select Case LogType

            Case eLogType.Console
                If Pre Then Console.WriteLine("")
                If Header Then
                    ' HH gives a 24-hour clock, and the stamp uses local time rather than UTC.
                    Console.WriteLine(String.Format("{0} :: {1}", DateTime.Now.ToString("yyyy-MM-dd @ HH:mm:ss"), Text))
                Else
                    Console.WriteLine(Text)
                End If
                If Post Then Console.WriteLine("")

            Case eLogType.File
                ' The same lines as on the console, appended in one write.
                Dim Lines As String = If(Header, String.Format("{0} :: {1}", DateTime.Now.ToString("yyyy-MM-dd @ HH:mm:ss"), Text), Text) & Environment.NewLine
                If Pre Then Lines = Environment.NewLine & Lines
                If Post Then Lines &= Environment.NewLine
                IO.File.AppendAllText(_FilePath, Lines)

            Case Else

        End Select

    End Sub


End Class
