Imports System.IO
Imports System.Text
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' SelfUpdater.exe started as a process in an install folder, with the command line of the main
''' program.
''' </summary>
Public Class SelfUpdateFormTests

    <Fact>
    Public Sub RelaunchStartsMainProgramWithBuiltCommandLineAndCopiesNothing()
        Dim app As New Install()
        app.AddMainApp("MainApp.exe")
        app.AddMainApp("update-download\MainApp.exe")

        Dim p As Process = app.Start("/cm:-r /ap:""My App"" /to:500")
        ' SelfUpdater may exit before the main program it started has written its arguments, hence
        ' the wait below.
        Assert.True(p.WaitForExit(30000))

        ' Waiting for a line feed means one whole start has been recorded.
        Dim recorded As String = app.WaitFor("MainApp.args.txt", vbLf)
        ' The given switches are kept, /to:500 among them, and the defaults Build adds follow in
        ' its own fixed order, not the order given.
        Assert.Equal("/cm:-r" & vbTab & "/ap:My App" & vbTab & "/os:update/sample/app" & vbTab & "/rp:confirm.htm" & vbTab &
                     "/dl:update-download" & vbTab & "/bk:update-backup" & vbTab & "/to:500" & vbTab & "/sl:-off" & vbTab & "/do:-off" & vbLf,
                     recorded)
        ' A relaunch writes no update log and no last_oneself.xml.
        Assert.False(File.Exists(app.Item("update.log")))
        Assert.False(File.Exists(app.Item("last_oneself.xml")))
    End Sub

    <Fact>
    Public Sub UpdateCopiesDownloadedFilesLogsThemAndStartsMainProgram()
        ' A Japanese local name checks that the copy and the shift_jis update log handle non-ASCII
        ' names.
        Dim app As New Install(Install.SampleVersionList.Replace("readme.txt", "お知らせ.txt"))
        app.AddMainApp("dl\MainApp.exe")
        File.WriteAllText(app.Item("お知らせ.txt"), "old")
        ' The new copy sits in the folder named by /dl:dl; the old one is in the install folder.
        File.WriteAllText(app.Item("dl\お知らせ.txt"), "new")

        Dim p As Process = app.Start("/cm:-u /ap:App /dl:dl")
        Assert.True(p.WaitForExit(30000))

        Assert.Equal("new", File.ReadAllText(app.Item("お知らせ.txt")))
        Assert.True(File.Exists(app.Item("MainApp.exe")))
        Dim lines As String() = File.ReadAllLines(app.Item("update.log"), Encoding.GetEncoding("shift_jis"))
        Assert.Equal(2, lines.Length)
        ' There is one log line per copied file: timestamp, name and the update value from the
        ' list.
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d, MainApp\.exe, 1\.2$", lines(0))
        Assert.Matches("^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d, お知らせ\.txt, 1\.1$", lines(1))
        ' After the update, the version list is copied unchanged to last_oneself.xml.
        Assert.Equal(File.ReadAllText(app.Item("chk_oneself.xml")), File.ReadAllText(app.Item("last_oneself.xml")))
        Assert.StartsWith("/cm:-u" & vbTab & "/ap:App" & vbTab, app.WaitFor("MainApp.args.txt", vbLf))
    End Sub

    <Fact>
    Public Sub BadCommandIsRefusedAndStartsNothing()
        Dim app As New Install()
        app.AddMainApp("MainApp.exe")

        Using p As Process = app.Start("/cm:-x /ap:App")
            Try
                ' The test waits for the refusal warning in the log, then kills the process
                ' instead of waiting for it to exit.
                app.WaitFor("SelfUpdater*.log", ",WARN,""パラメータが異常です。""")
            Finally
                p.Kill()
            End Try
        End Using

        ' The main program was never started, so it recorded no arguments.
        Assert.False(File.Exists(app.Item("MainApp.args.txt")))
    End Sub

    <Fact>
    Public Sub LocalNameLeavingInstallFolderIsRefused()
        ' Both separator styles are checked.
        For Each name As String In {"..\x.txt", "../x.txt"}
            Dim app As New Install(Install.SampleVersionList.Replace("readme.txt", name))
            ' x.txt in the install folder is the copy source; the list's local name points one
            ' folder up.
            File.WriteAllText(app.Item("x.txt"), "source")

            Using p As Process = app.Start("/cm:-u /ap:App")
                Try
                    app.WaitFor("SelfUpdater*.log", "ファイルパスが不正です。" & name)
                Finally
                    p.Kill()
                End Try
            End Using

            ' The folder above the install folder is the random one made for this Install, so no
            ' other test can have put x.txt there.
            Assert.False(File.Exists(Path.Combine(app.Folder, "..", "x.txt")))
        Next
    End Sub

End Class
