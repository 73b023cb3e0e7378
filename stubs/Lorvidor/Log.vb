' Stands in for the maker's Lorvidor.Core library (Lorvidor.Core.Diagnostics.Log), which can't be had:
' a small working replacement with only the members the program calls.
Namespace Lorvidor.Core.Diagnostics.Log

    ''' <summary>
    ''' How much a sink writes: a message is written when its level is within the sink's level.
    ''' </summary>
    Public Enum Levels
        [ERROR] = 1
        ALERT = 2
        WARNING = 3
        NORMAL = 4
        DEBUG = 5
    End Enum

    Public Class Message
        Private ReadOnly _text As Text.StringBuilder

        Public Sub New(text As String)
            _text = New Text.StringBuilder(text)
        End Sub

        Public Function Append(name As String, value As String) As Message
            _text.Append($" [{name}: {value}]")
            Return Me
        End Function

        Public Function Append(elapsed As TimeSpan) As Message
            Return Append("elapsed", elapsed.ToString())
        End Function

        Public Overrides Function ToString() As String
            Return _text.ToString()
        End Function
    End Class

    Public MustInherit Class Sink
        Private ReadOnly _level As Levels

        Protected Sub New(level As Levels)
            _level = level
        End Sub

        Friend Sub Write(level As Levels, label As String, text As String)
            If level <= _level Then WriteLine($"{DateTime.Now:yyyy-MM-dd HH:mm:ss} {label} {text}")
        End Sub

        Protected MustOverride Sub WriteLine(line As String)
    End Class

    Public Class ConsoleLog : Inherits Sink
        Public Sub New(level As Levels)
            MyBase.New(level)
        End Sub

        Protected Overrides Sub WriteLine(line As String)
            Console.WriteLine(line)
        End Sub
    End Class

    ''' <summary>
    ''' Stands in for the Windows event log: each entry is appended to &lt;source&gt;.log in the
    ''' system temp folder.
    ''' </summary>
    Public Class EventLog : Inherits Sink
        Private ReadOnly _path As String

        Public Sub New(source As String, level As Levels)
            MyBase.New(level)
            _path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), source & ".log")
        End Sub

        Protected Overrides Sub WriteLine(line As String)
            ' Shared access, as several runs may write the same log at once.
            Using stream As New System.IO.FileStream(_path, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite),
                  writer As New System.IO.StreamWriter(stream)
                writer.WriteLine(line)
            End Using
        End Sub
    End Class

    Public Class Pool
        Private ReadOnly _sinks As Sink()

        Public Sub New(sinks As Sink())
            _sinks = sinks
        End Sub

        Private Sub Write(level As Levels, label As String, text As String)
            For Each sink In _sinks
                sink.Write(level, label, text)
            Next
        End Sub

        Public Sub Debug(message As Message)
            Write(Levels.DEBUG, "DEBUG", message.ToString())
        End Sub

        Public Sub Information(message As Message)
            Write(Levels.NORMAL, "INFORMATION", message.ToString())
        End Sub

        Public Sub Log(message As Message)
            Write(Levels.NORMAL, "LOG", message.ToString())
        End Sub

        Public Sub Warning(message As Message)
            Write(Levels.WARNING, "WARNING", message.ToString())
        End Sub

        Public Sub Alert(message As Message)
            Write(Levels.ALERT, "ALERT", message.ToString())
        End Sub

        Public Sub [Error](message As Message, ex As Exception)
            Write(Levels.ERROR, "ERROR", message.Append("exception", ex.Message).ToString())
        End Sub
    End Class
End Namespace
