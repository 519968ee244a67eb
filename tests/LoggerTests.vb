Imports System.IO
Imports Xunit

''' <summary>Logger as a caller uses it.</summary>
Public Class LoggerTests

    ''' <summary>
    ''' The path is random per instance, and xUnit makes a new instance for each test, so every test
    ''' writes to its own empty log.
    ''' </summary>
    Private ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".log")

    Public Sub New()
        ' Logger is set through the type, not an instance, so its settings are shared and every
        ' test must set them again here.
        Logger.LogFilePath = LogFile
        Logger.AllowLogOut = True
    End Sub

    Private Function LogLines() As String()
        ' The log file exists only after the first written line, so no file means no lines.
        Return If(File.Exists(LogFile), File.ReadAllLines(LogFile), New String() {})
    End Function

    <Fact>
    Public Sub WritesOneTemplateLineAtOrAboveTheLevelAndNothingBelow()
        Logger.LogOutLevel = Logger.LEVEL.DEBUG
        Logger.DebugOut("debug line")
        Logger.InfoOut("info line")
        Logger.LogOutLevel = Logger.LEVEL.WARN
        ' INFO is below the WARN level and is dropped.
        Logger.InfoOut("below the level")
        Logger.WarnOut("warn line")
        Logger.AllowLogOut = False
        ' With AllowLogOut off, not even ERROR is written, so only three lines remain.
        Logger.ErrorOut("not allowed")

        Dim lines As String() = LogLines()
        Assert.Equal(3, lines.Length)
        ' Each line is a quoted timestamp, the level, then the quoted message, separated by
        ' commas.
        Assert.Matches("^""\d{4}/\d\d/\d\d \d\d:\d\d:\d\d"",DEBUG,""debug line""$", lines(0))
        Assert.EndsWith(",INFO,""info line""", lines(1))
        Assert.EndsWith(",WARN,""warn line""", lines(2))
    End Sub

    <Fact>
    Public Sub KeepsEveryLineWhenThreadsLogAtOnce()
        Logger.LogOutLevel = Logger.LEVEL.WARN
        ' 200 writes at once must give 200 separate lines, none lost or merged.
        Threading.Tasks.Parallel.For(0, 200, Sub(i) Logger.WarnOut("line " & i))
        Assert.Equal(200, LogLines().Length)
    End Sub

    <Fact>
    Public Sub PutsExceptionChainAndObjectDumpInsideTheMessageField()
        Logger.LogOutLevel = Logger.LEVEL.WARN
        Dim ex As New ApplicationException("outer", New InvalidOperationException("inner"))
        Logger.WarnOut("failed", ex, New With {Key .Id = 7}, "item", 1)

        Dim text As String = File.ReadAllText(LogFile)
        ' The file may start with a byte order mark. The exception chain is numbered, with the
        ' outer exception as No:1.
        Assert.Matches("^\uFEFF?""[^""]+"",WARN,""failed\r?\nNo:1\r?\nApplicationException\r?\n", text)
        Assert.Matches("=\r?\nNo:2\r?\nInvalidOperationException\r?\n(.*\r?\n)*\(内部メッセージ  \)inner\r?\n", text)
        Assert.Matches("\(プロパティ\[1\]\)item As .+ = \{ Id = 7 \}\r?\n\(プロパティ\[0\]\)Id As Int32 = 7\r?\n""\r?\n$", text)
        ' Four quote characters give five pieces when split, so there are exactly two quoted
        ' fields. The multi-line dump therefore stays inside the message field.
        Assert.Equal(4, text.Split(""""c).Length - 1)
    End Sub

End Class
