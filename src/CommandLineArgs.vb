' Turns switch arguments, each a slash, a three-letter key and a colon followed by a value, into
' string properties that start from built-in defaults. It can also turn those properties back into
' such an argument string. The constructor is the only parser, and Build is its reverse, so the
' settings can be handed to another launch. The three URL methods read the domain, site and page
' properties on every call, so a change made after construction shows up in the next URL.
Imports System.Collections.ObjectModel

Public Class CommandLineArgs

    ''' <summary>
    ''' The default for both domain properties, and the value Build leaves out.
    ''' </summary>
    Const DefaultDomain As String = "http://www.updates.example"

    ''' <summary>
    ''' Every switch, such as "/cm:", is exactly four characters, and the parser compares each
    ''' argument's first four characters against them.
    ''' </summary>
    Const SwitchLen As Integer = 4             ' "/??:"=4文字
    ''' <summary>
    ''' The value starts right after the colon.
    ''' </summary>
    Const ValueIndex As Integer = SwitchLen             ' "/??:" = 0～3⇒ValueIndex=4

    Public Property CtlCommand As String = String.Empty    ' /cm:xxxxxxxx(update/check/download)
    Public Property AppName As String = String.Empty       ' /ap:"yyyyyyyy"(自システムの名前)
    Public Property ExecName As String = String.Empty      ' /ex:zzzzzzzz(自システム実行アプリケーション)
    Public Property RetCommand As String = String.Empty    ' /re:"xxxx -yyyy -zzzz"(復帰時にシステムに渡すコマンドライン引数)
    Public Property OneselfDomain As String = DefaultDomain     ' /od:xxxx (取得元サイトのドメイン)
    Public Property OneselfSite As String = "update/sample/app"     ' /os:xxxx (取得元サイトのパス)
    Public Property UpdateDomain As String = DefaultDomain     ' /ud:xxxx (更新元サイトのドメイン)
    Public Property UpdateSite As String = String.Empty      ' /us:xxxx  (更新サイト名の指定)
    Public Property ResponsePage As String = "confirm.htm"     ' /rp:xxxx        (ダウンロード可否応答ページファイル名 /cm:check時)
    Public Property UpdatePage As String = String.Empty      ' /up:xxxx (http://、https://で始まらない場合は更新元ドメインからの相対パス)
    Public Property DownloadDir As String = "update-download"     ' /dl:update-download (更新ファイル保存フォルダ名)
    Public Property BackupDir As String = "update-backup"     ' /bk:update-backup (更新前ファイルのバックアップフォルダ名)
    ''' <summary>
    ''' Kept as a string; the constructor replaces it only with text IsNumeric accepts, so a bad
    ''' /to: leaves this default or an earlier accepted value.
    ''' </summary>
    Public Property TimeoutTime As String = "90000"      ' /to:90000        (Timeout時間default=90000m秒)
    Public Property SilentUpdate As String = "-off"    ' /sl:-off        (ダウンロード状況、各種確認を表示しない場合 /sl:-on)
    Public Property DownloadOnly As String = "-off"    ' /do:-off        (ダウンロードのみ処理する場合 /do:-on)
                                                       ' コマンドライン数
    Public Property Count As Integer

    ''' <summary>
    ''' コマンドライン引数を取得し、内部プロパティにセットする
    ''' </summary>
    ''' <param name="Args">ReadOnlyCollection(Of String)</param>
    Sub New(ByVal Args As ReadOnlyCollection(Of String))
        Dim i As Integer
        Dim work As String
        Dim Value As String

        ' Count covers every argument passed, including unknown or too-short ones.
        Me.Count = Args.Count         ' コマンドライン引数の個数をセットする
        ' Arguments are applied in order, so when a switch appears twice the later value wins.
        For i = 0 To Args.Count - 1
            Logger.DebugOut(Args.Item(i))
            ' Left and Mid take what there is, so an argument shorter than four characters matches
            ' no switch and is skipped like an unknown one.
            work = Left(Args.Item(i), SwitchLen)      ' コマンドライン引数の頭4文字を取り出す
            ' Mid counts from 1, so ValueIndex + 1 = 5 starts just past the colon: "/CM:Update"
            ' gives work "/CM:" and Value "Update". The match below ignores case, but Value keeps
            ' its case and is stored untrimmed.
            Value = Mid(Args.Item(i), ValueIndex + 1)        ' コマンドライン引数からSWITCH文字(3文字+:)を取り除いた文字列
            Select Case work.ToLower()
                Case "/cm:" : Me.CtlCommand = Value
                Case "/ap:" : Me.AppName = Value
                Case "/ex:" : Me.ExecName = Value
                Case "/re:" : Me.RetCommand = Value
                Case "/od:" : Me.OneselfDomain = Value
                Case "/os:" : Me.OneselfSite = Value
                Case "/ud:" : Me.UpdateDomain = Value
                Case "/us:" : Me.UpdateSite = Value
                Case "/rp:" : Me.ResponsePage = Value
                Case "/up:" : Me.UpdatePage = Value
                Case "/dl:" : Me.DownloadDir = Value
                Case "/bk:" : Me.BackupDir = Value
                Case "/to:" : If IsNumeric(Value) Then : Me.TimeoutTime = Value : End If
                Case "/sl:" : Me.SilentUpdate = Value
                Case "/do:" : Me.DownloadOnly = Value
                ' Unknown switches land here and are ignored without error.
                Case Else
            End Select
        Next
    End Sub
    ''' <summary>
    ''' セットされたプロパティから指定されたコマンドライン引数を元に戻して返す
    ''' </summary>
    ''' <returns>String</returns>
    Public Function Build() As String
        ' Each non-empty property becomes a space, its switch and its trimmed value, so a
        ' non-empty result starts with a space and an all-empty set gives "".
        Dim buf As String = String.Empty

        If Me.CtlCommand.Trim() <> String.Empty Then _
            buf &= " /cm:" & Me.CtlCommand.Trim()
        ' AppName and RetCommand are wrapped in double quotes so that values with spaces stay one
        ' argument when the string is split again.
        If Me.AppName.Trim() <> String.Empty Then _
            buf &= " /ap:""" & Me.AppName.Trim() & """"
        If Me.ExecName.Trim() <> String.Empty Then _
            buf &= " /ex:" & Me.ExecName.Trim()
        If Me.RetCommand.Trim() <> String.Empty Then _
            buf &= " /re:""" & Me.RetCommand.Trim() & """"
        ' A domain equal to DefaultDomain is left out because a fresh parse restores that default
        ' anyway; other properties are written even when they hold their defaults.
        If Me.OneselfDomain.Trim() <> String.Empty AndAlso _
        Me.OneselfDomain.Trim() <> DefaultDomain  Then _
            buf &= " /od:" & Me.OneselfDomain.Trim()
        If Me.OneselfSite.Trim() <> String.Empty Then _
            buf &= " /os:" & Me.OneselfSite.Trim()
        If Me.UpdateDomain.Trim() <> String.Empty AndAlso _
        Me.UpdateDomain.Trim() <> DefaultDomain  Then _
            buf &= " /ud:" & Me.UpdateDomain.Trim()
        If Me.UpdateSite.Trim() <> String.Empty Then _
            buf &= " /us:" & Me.UpdateSite.Trim()
        If Me.ResponsePage.Trim() <> String.Empty Then _
            buf &= " /rp:" & Me.ResponsePage.Trim()
        If Me.UpdatePage.Trim() <> String.Empty Then _
            buf &= " /up:" & Me.UpdatePage.Trim()
        If Me.DownloadDir.Trim() <> String.Empty Then _
            buf &= " /dl:" & Me.DownloadDir.Trim()
        If Me.BackupDir.Trim() <> String.Empty Then _
            buf &= " /bk:" & Me.BackupDir.Trim()
        If Me.TimeoutTime.Trim() <> String.Empty Then _
            buf &= " /to:" & Me.TimeoutTime.Trim()
        If Me.SilentUpdate.Trim() <> String.Empty Then _
            buf &= " /sl:" & Me.SilentUpdate.Trim()
        If Me.DownloadOnly.Trim() <> String.Empty Then _
            buf &= " /do:" & Me.DownloadOnly.Trim()
        Logger.DebugOut(buf)
        Return buf
    End Function

    ''' <summary>
    ''' 自分自身のURLを返す
    ''' </summary>
    ''' <param name="AddStr">String</param>
    ''' <returns>String</returns>
    Public Function GetOneselfUrl(Optional ByVal AddStr As String = "") As String
        ' The domain passes through AddBackslashEndsWith, and the site through
        ' RemoveBackslashStartsWith and then AddBackslashEndsWith, all with "/". AddStr, when
        ' given, is appended unchanged after that.
        Dim url As String = Utilities.AddBackslashEndsWith(Me.OneselfDomain, "/") &
                            Utilities.AddBackslashEndsWith(Utilities.RemoveBackslashStartsWith(Me.OneselfSite, "/"), "/")
        If AddStr <> String.Empty Then url = url & AddStr

        Return url
    End Function
    ''' <summary>
    ''' 更新するサイトのURLを返す
    ''' </summary>
    ''' <param name="AddStr">String</param>
    ''' <returns>String</returns>
    Public Function GetUpdateUrl(Optional ByVal AddStr As String = "") As String
        ' Built the same way as GetOneselfUrl; UpdateSite starts empty, so without /us: only the
        ' domain part contributes.
        Dim url As String = Utilities.AddBackslashEndsWith(Me.UpdateDomain, "/") &
                            Utilities.AddBackslashEndsWith(Utilities.RemoveBackslashStartsWith(Me.UpdateSite, "/"), "/")
        If AddStr <> String.Empty Then url = url & AddStr

        Return url
    End Function
    ''' <summary>
    ''' 更新するページの完全URLを返す
    ''' </summary>
    ''' <returns>String</returns>
    Public Function GetUpdatePageUrl() As String
        Dim url As String = String.Empty

        ' Looks for either scheme anywhere in UpdatePage, ignoring case, and returns such a value
        ' unchanged; anything else, including an empty UpdatePage, is joined to UpdateDomain.
        If Me.UpdatePage.ToLower().IndexOf("http://") > -1 OrElse Me.UpdatePage.ToLower().IndexOf("https://") > -1 Then
            url = Me.UpdatePage
        Else
            ' Unlike GetUpdateUrl, UpdateSite plays no part here.
            url = Utilities.AddBackslashEndsWith(Me.UpdateDomain, "/") &
                  Utilities.RemoveBackslashStartsWith(Me.UpdatePage, "/")
        End If

        Return url
    End Function

End Class
