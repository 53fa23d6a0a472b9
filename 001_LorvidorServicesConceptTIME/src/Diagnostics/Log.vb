Namespace Global.Lorvidor.Services.Diagnostics
  ''' <summary>
  ''' Log levels and messages; Pool inherits this class, so Levels and Message are reachable
  ''' through a Pool instance too.
  ''' </summary>
  Public Class Log

    Public Enum Levels
      Debug
      Information
      Warning
      [Error]
    End Enum

    ''' <summary>
    ''' Message text followed by its key=value pairs and duration.
    ''' </summary>
    Public Class Message
      Private ReadOnly _text As StringBuilder

      Public Sub New(text As String)
        _text = New StringBuilder(text)
      End Sub

      Public Function Append(key As String, value As String) As Message
        _text.Append(" ").Append(key).Append("=").Append(value)
        Return Me
      End Function

      Public Function Append(duration As TimeSpan) As Message
        Return Append("duration", duration.ToString())
      End Function

      Public Overrides Function ToString() As String
        Return _text.ToString()
      End Function
    End Class

    ''' <summary>
    ''' Writes each message as one line of the log file.
    ''' </summary>
    Public Class Pool
      Inherits Log

      Private ReadOnly _path As String
      Private ReadOnly _lock As New Object

      Public Sub New(path As String)
        _path = path
      End Sub

      Public Sub Log(message As Message, level As Levels)
        Dim _line As String = String.Concat(Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), " ", level.ToString().ToUpper(), " ", message.ToString())
        SyncLock _lock
          File.AppendAllText(_path, _line.Replace(Environment.NewLine, " | ") + Environment.NewLine)
        End SyncLock
      End Sub

      Public Sub Debug(message As Message)
        Log(message, Levels.Debug)
      End Sub

      Public Sub Information(message As Message)
        Log(message, Levels.Information)
      End Sub

      Public Sub Warning(message As Message)
        Log(message, Levels.Warning)
      End Sub

      Public Sub [Error](message As Message, exception As Exception)
        Log(message.Append("exception", exception.ToString()), Levels.Error)
      End Sub
    End Class

  End Class
End Namespace
