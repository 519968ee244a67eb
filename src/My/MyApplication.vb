' Configures the shared Logger's file and level when the application starts, and passes any
' exception left unhandled to that logger.
Imports System.IO
Imports System.Reflection

Namespace My

' 次のイベントは MyApplication で利用できます:
' 
' Startup: アプリケーションの起動時に発生します。
' Shutdown: アプリケーションが閉じられたときに発生します。
' UnhandledException: 処理されない例外がスローされたときに発生します。
' StartupNextInstance: シングル インスタンス アプリケーションがすでにアクティブになっているときに起動された場合に発生します。
' NetworkAvailabilityChanged: ネットワーク接続が確立された場合または切断された場合に発生します。
Partial Class MyApplication

    Private Sub MyApplication_Startup(sender As Object, e As ApplicationServices.StartupEventArgs) _
    Handles Me.Startup
        Dim _LocationExe As String = Assembly.GetExecutingAssembly().Location
        Dim _DirectoryName As String = Path.GetDirectoryName(_LocationExe)
        ' The log goes in the executable's folder, named by the assembly name followed by the
        ' current date as yyyy_MM_dd, so each day's runs write to their own file.
        Logger.LogFilePath = _DirectoryName & "\" & My.Application.Info.AssemblyName _
                             & Date.Today.ToString("yyyy_MM_dd") & ".log"
        ' Startup is raised before the startup form is created, so this level is set before the
        ' rest of the program logs.
        Logger.LogOutLevel = Logger.LEVEL.WARN
    End Sub

    Private Sub MyApplication_Shutdown(sender As Object, e As EventArgs) _
    Handles Me.Shutdown

    End Sub

    Private Sub MyApplication_UnhandledException(sender As Object, e As ApplicationServices.UnhandledExceptionEventArgs) _
    Handles Me.UnhandledException
        Dim Message As String = "ハンドルされていない例外がアプリケーションで発生しました。"
        ' The exception object is passed along with the message, not only its text.
        Logger.ErrorOut(Message, e.Exception)
    End Sub

    Private Sub MyApplication_StartupNextInstance(sender As Object, e As ApplicationServices.StartupNextInstanceEventArgs) _
    Handles Me.StartupNextInstance

    End Sub

End Class
End Namespace
