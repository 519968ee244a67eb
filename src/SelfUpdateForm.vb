' Reads its command-line arguments and, depending on the command, either relaunches the
' application ("-r") or copies the downloaded "auto" and "unpack" files into the application
' folder and then launches it ("-u"). The Load handler builds the application and download paths,
' rejects unknown commands and calls DoStart. DoStart reads the file entries from chk_oneself.xml
' and resolves every path through CombineWithinBase so it stays inside its base folder. It records
' each copied file with UpdateLog and starts the program with ExecApp. Success or failure,
' DoStart's Finally block sets _Closeme and closes the form.
#Region " Imports "

Imports System.Threading

#End Region

Public Class SelfUpdateForm

#Region " Private Definitions "

    Private Const CheckOneselfXML As String = "chk_oneself.xml"
    Private Const LastOneselfXML As String = "last_oneself.xml"

    ''' <summary>
    ''' Parsed once when the form is constructed; CtlCommand, AppName, DownloadDir and Build are all
    ''' read from it.
    ''' </summary>
    Private _CmdlineArgs As New CommandLineArgs(My.Application.CommandLineArgs)

    Private _ApplicationPath As String = String.Empty   '実行ファイルパス
    Private _DownloadPath As String = String.Empty      '自動更新用ダウンロードパス

    ''' <summary>
    ''' Set to True just before each Me.Close call in this class.
    ''' </summary>
    Private _Closeme As Boolean = False                 '終了フラグ

#End Region

    Private Sub SelfUpdateForm_Load(sender As Object, e As EventArgs) Handles Me.Load

        Logger.DebugOut("[SelfUpdateForm_Load]")

        Try
            _ApplicationPath = Utilities.AddBackslashEndsWith(Application.StartupPath)
            Logger.DebugOut("ApplicationPath:" & _ApplicationPath)

            ' The command is checked only when arguments exist; with none, loading goes on to
            ' DoStart.
            If _CmdlineArgs.Count > 0 Then
                Logger.DebugOut("CtlCommand:" & _CmdlineArgs.CtlCommand)
                Logger.DebugOut("OneselfDomain:" & _CmdlineArgs.OneselfDomain)
                Logger.DebugOut("UpdateDomain:" & _CmdlineArgs.UpdateDomain)

                ' ToLower makes the check case-insensitive, so "-R" and "-U" are accepted too;
                ' both valid commands fall through to the path setup below.
                Select Case _CmdlineArgs.CtlCommand.ToLower
                    Case "-r", "-u"
                    Case Else
                        Logger.WarnOut("パラメータが異常です。")
                        MessageBox.Show("パラメータが異常です。", "起動", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        _Closeme = True
                        Me.Close()
                        Exit Sub
                End Select
            End If

            Me.Text = _CmdlineArgs.AppName
            ' The download folder sits under the application folder and gets a trailing separator,
            ' because CombineWithinBase joins it to file names by plain concatenation.
            _DownloadPath = Utilities.AddBackslashEndsWith(_ApplicationPath & _CmdlineArgs.DownloadDir)
            Logger.DebugOut("DownloadPath:" & _DownloadPath)

            DoStart()

        Catch ex As Exception
            Logger.WarnOut("[SelfUpdateForm_Load -> Exception]", ex)
            Throw ex

        Finally
        End Try

    End Sub

    '                                                                                                                                                                                                                                                                                                                                                                                                                                        20161104
    'Timer処理

    ''' <summary>
    ''' Timerの代わり
    ''' </summary>
    Private Sub WaitTimer(Timeout As Integer)
        ' Each pass sleeps 100 ms, so ten ticks make one second. Timeout 2 exits after 20 ticks,
        ' about two seconds plus DoEvents time. DoEvents keeps the form repainting meanwhile.
        Dim Ticks As Integer = 0

        Do
            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
            Ticks += 1
            If (Ticks \ 10) >= Timeout Then Exit Do
        Loop
    End Sub

    '                                                                                                                                                                                                                                                                                                                                                                                                                                        20160217
    '起動処理

    ''' <summary>
    ''' 実行処理
    ''' </summary>
    Private Sub DoStart()
        Dim TargetXmlName As String
        Dim LastXmlName As String
        Dim xmlFunc As New XMLFunctions

        TargetXmlName = _ApplicationPath & CheckOneselfXML
        LastXmlName = _ApplicationPath & LastOneselfXML

        Try
            ' Loaded once before branching; both commands read the "auto" entry from this
            ' document.
            xmlFunc.OpenXMLDoc(TargetXmlName)

            If _CmdlineArgs.CtlCommand.ToLower = "-r" Then
                WaitTimer(1)

                ExecApp(CombineWithinBase(_ApplicationPath, xmlFunc.GetFile("auto").Local), _CmdlineArgs.Build)

            ElseIf _CmdlineArgs.CtlCommand.ToLower = "-u" Then
                WaitTimer(2)

                Dim UpdateLine As String = String.Empty

                ' If a Local value resolves outside its base folder, CombineWithinBase throws
                ' here. The Catch below then shows the message, and no file is copied and nothing
                ' is launched.
                Dim AutoSource As String = CombineWithinBase(_DownloadPath, xmlFunc.GetFile("auto").Local)
                Dim AutoTarget As String = CombineWithinBase(_ApplicationPath, xmlFunc.GetFile("auto").Local)
                Dim UnpackSource As String = CombineWithinBase(_DownloadPath, xmlFunc.GetFile("unpack").Local)
                Dim UnpackTarget As String = CombineWithinBase(_ApplicationPath, xmlFunc.GetFile("unpack").Local)

                ' A missing source file is skipped without error; the True argument overwrites an
                ' existing target.
                If IO.File.Exists(AutoSource) Then
                    IO.File.Copy(AutoSource, AutoTarget, True)
                    ' Each log line holds a timestamp, the entry's Local name and its Update
                    ' value, separated by commas.
                    UpdateLine = String.Format("{0}, {1}, {2}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), xmlFunc.GetFile("auto").Local, xmlFunc.GetFile("auto").Update)
                    UpdateLog(UpdateLine)
                End If

                If IO.File.Exists(UnpackSource) Then
                    IO.File.Copy(UnpackSource, UnpackTarget, True)
                    UpdateLine = String.Format("{0}, {1}, {2}", DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), xmlFunc.GetFile("unpack").Local, xmlFunc.GetFile("unpack").Update)
                    UpdateLog(UpdateLine)
                End If

                ' The check XML is reopened, and only on success is it copied over
                ' last_oneself.xml.
                If xmlFunc.OpenXMLDoc(TargetXmlName) Then
                    IO.File.Copy(TargetXmlName, LastXmlName, True)
                End If

                ExecApp(CombineWithinBase(_ApplicationPath, xmlFunc.GetFile("auto").Local), _CmdlineArgs.Build)
            End If

        Catch ex As Exception
            Logger.WarnOut("[DoStart -> Exception]", ex)
            ' On any failure the user sees the message, the application is not started, and the
            ' Finally block still closes the form.
            MessageBox.Show(ex.Message, "更新エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Finally
            xmlFunc = Nothing
            _Closeme = True
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' 基準フォルダ内のファイルパスを取得
    ''' </summary>
    ''' <param name="BasePath">基準フォルダ</param>
    ''' <param name="Name">ファイル名</param>
    Private Function CombineWithinBase(ByVal BasePath As String, ByVal Name As String) As String
        ' GetFullPath resolves ".." segments. The trailing backslash stops a sibling such as
        ' "C:\App2\x.exe" from matching base "C:\App".
        Dim BaseFull As String = Utilities.AddBackslashEndsWith(IO.Path.GetFullPath(BasePath))
        ' Name "..\x.exe" with base "C:\App\" becomes "C:\x.exe", which fails the prefix test
        ' below and throws.
        Dim FullName As String = IO.Path.GetFullPath(BasePath & Name)

        ' Ordinal case-insensitive comparison, so "c:\app\" and "C:\App\" count as the same base.
        If Not FullName.StartsWith(BaseFull, StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("ファイルパスが不正です。" & Name)
        End If

        Return FullName
    End Function

    ''' <summary>
    ''' アプリケーション実行
    ''' </summary>
    ''' <param name="AppName">実行パス</param>
    ''' <param name="Args">パラメータ</param>
    ''' <param name="Wait">実行制御（デフォルトは制御無し）</param>
    Private Sub ExecApp(ByVal AppName As String, ByVal Args As String, Optional Wait As Boolean = False)

        Logger.DebugOut("[ExecApp]")
        Logger.DebugOut(AppName)
        Logger.DebugOut(Args)

        ' With Wait left False, ExecApp returns right after Start and DoStart then closes the
        ' form. ErrorDialog makes the system show its own error dialog if the program cannot be
        ' started.
        Dim p As New Process()
        Dim psi As New ProcessStartInfo(AppName, Args)
        psi.WindowStyle = ProcessWindowStyle.Normal
        psi.ErrorDialog = True

        Try
            With p
                .StartInfo = psi
                .Start()

                If Wait Then
                    .WaitForExit()
                End If
            End With

        Catch ex As Exception
            Logger.WarnOut("[ExecApp -> Exception]", ex)
            Throw ex

        Finally
            psi = Nothing
            p = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' 更新履歴の保存
    ''' </summary>
    ''' <param name="Message">書き込む内容</param>
    Private Sub UpdateLog(ByVal Message As String)

        ' Appends to update.log in the application folder using Shift_JIS. A write error is only
        ' logged, but a failure to open the file propagates to DoStart's Catch.
        Using sw As New IO.StreamWriter(_ApplicationPath & "update.log", True, System.Text.Encoding.GetEncoding("shift_jis"))
            Try
                sw.WriteLine(Message)

            Catch ex As Exception
                Logger.WarnOut("[UpdateLog -> Exception]", ex)

            Finally
                sw.Close()
            End Try
        End Using

    End Sub

End Class
