Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>CommandLineArgs, the command line model.</summary>
Public Class CommandLineArgsTests

    ''' <summary>
    ''' Each string is one argument as the process would get it after the shell split, wrapped in
    ''' the ReadOnlyCollection that the CommandLineArgs constructor takes.
    ''' </summary>
    Private Shared Function Parse(ParamArray args As String()) As CommandLineArgs
        Return New CommandLineArgs(New ReadOnlyCollection(Of String)(args))
    End Function

    <Fact>
    Public Sub ParsesSwitchesAndBuildsACommandLineThatParsesBack()
        ' Switch names are given in mixed case (/CM, /Ap) and still read, and the unknown /xx and
        ' the bare "ab" are accepted.
        Dim cmd As CommandLineArgs = Parse("/CM:-u", "ab", "/Ap:My App", "/to:soon", "/dl:dl", "/od:http://self.example", "/xx:other")
        ' "/to:soon" is not a number, so TimeoutTime keeps 90000. UpdateDomain and ResponsePage
        ' were not given and show their defaults. Count is 7, the number of strings passed.
        Assert.Equal({"-u", "My App", "90000", "dl", "http://self.example", "http://www.updates.example", "confirm.htm", "7"},
                     {cmd.CtlCommand, cmd.AppName, cmd.TimeoutTime, cmd.DownloadDir, cmd.OneselfDomain, cmd.UpdateDomain, cmd.ResponsePage, cmd.Count.ToString()})

        Dim built As String = cmd.Build()
        ' Split as a command line: spaces separate arguments, except inside quotes, which go.
        Dim args As String() = Regex.Matches(built, "(""[^""]*""|[^\s""])+").Cast(Of Match)().Select(Function(m) m.Value.Replace("""", "")).ToArray()
        ' The split keeps a quoted run together, so AppName can only come back as "My App" if
        ' Build wrapped that value in quotes.
        Dim again As CommandLineArgs = Parse(args)
        Assert.Equal("My App", again.AppName)
        Assert.Equal("http://self.example", again.OneselfDomain)
        ' Build of the re-parsed arguments must equal the first Build, so the switches and values
        ' Build writes survive its own round trip unchanged.
        Assert.Equal(built, again.Build())
    End Sub

    <Fact>
    Public Sub JoinsUrlsWithSingleSlashes()
        Dim cmd As CommandLineArgs = Parse("/od:http://self.example/", "/os:/app/", "/ud:http://up.example", "/us:site", "/up:/page.htm")
        ' The domain ends in "/" and /os starts and ends with "/", yet only one slash appears at
        ' each join.
        Assert.Equal("http://self.example/app/chk_oneself.xml", cmd.GetOneselfUrl("chk_oneself.xml"))
        ' The update URL is domain plus site and keeps a trailing slash.
        Assert.Equal("http://up.example/site/", cmd.GetUpdateUrl())
        Assert.Equal("http://up.example/page.htm", cmd.GetUpdatePageUrl())
        ' A /up value that is already a full URL is returned as is, with no update domain in
        ' front.
        Assert.Equal("http://other.example/page.htm", Parse("/up:http://other.example/page.htm").GetUpdatePageUrl())
    End Sub

End Class
