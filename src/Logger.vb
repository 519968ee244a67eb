' Writes leveled log records to a file as comma-separated lines and, for errors that carry an
' exception, can mail the exception details. Every setting is a shared property, read again on
' each call, so a change affects all later calls. The four level methods forward to Out. Out
' filters by AllowLogOut and LogOutLevel, fills the level's template with a quoted timestamp and
' message, and appends exception text from GetErrorInformation and an object dump from
' GetObjectInformation. It then appends the record under a lock and may call Mail.SendMail.
' Failures while writing the file or sending mail are swallowed.
Imports System.IO
Imports System.Text
Imports System.Reflection

''' <summary>
''' Holds only shared members. The templates are read from resources when the type is first
''' initialized, and each template must accept {0} for the quoted timestamp and {1} for the opened
''' message field. LogOutLevel is compared by enum value, so with WARN (2) the DEBUG (0) and INFO
''' (1) calls return at once, while WARN and ERROR calls are written.
''' </summary>
Public Class Logger

    ''' <summary>
    ''' ログ出力レベル
    ''' </summary>
    Public Enum LEVEL
        ''' <summary>
        ''' デバッグ
        ''' </summary>
        DEBUG = 0
        ''' <summary>
        ''' 情報
        ''' </summary>
        INFO = 1
        ''' <summary>
        ''' 警告
        ''' </summary>
        WARN = 2
        ''' <summary>
        ''' エラー
        ''' </summary>
        [ERROR] = 3
    End Enum

#Region "共通設定"
    ''' <summary>
    ''' ログを出力する際の閾値
    ''' ここに設定したレベル以上のログを出力する
    ''' </summary>
    Public Shared Property LogOutLevel As LEVEL = LEVEL.DEBUG

    ''' <summary>
    ''' ログを出力する許可フラグ
    ''' </summary>
    Public Shared Property AllowLogOut As Boolean = True

    ''' <summary>
    ''' コンソールにログをを出力する許可フラグ
    ''' </summary>
    Public Shared Property AllowLogConsoleOut As Boolean = True

    ''' <summary>
    ''' ログファイル
    ''' </summary>
    Public Shared Property LogFilePath As String = "C:\Logger.log"

    ''' <summary>
    ''' ログファイルへの書き込みを直列化するロック
    ''' </summary>
    Private Shared ReadOnly LogFileLock As New Object

#End Region


#Region "ログ用文字列テンプレート"
    ''' <summary>
    ''' DEBUG用のログ文字列テンプレート
    ''' </summary>
    Public Shared Property Log_DEBUG_Template As String = My.Resources.Log_DEBUG_Template

    ''' <summary>
    ''' INFO用のログ文字列テンプレート
    ''' </summary>
    Public Shared Property Log_INFO_Template As String = My.Resources.Log_INFO_Template

    ''' <summary>
    ''' WARN用のログ文字列テンプレート
    ''' </summary>
    Public Shared Property Log_WARN_Template As String = My.Resources.Log_WARN_Template

    ''' <summary>
    ''' ERROR用のログ文字列テンプレート
    ''' </summary>
    Public Shared Property Log_ERROR_Template As String = My.Resources.Log_ERROR_Template

#End Region


#Region "エラー時のメール通知関連"
    ''' <summary>
    ''' エラー時にメール通知するならTrue
    ''' </summary>
    ''' <remarks>通知先アドレスも指定してください</remarks>
    Public Shared Property ErrorMailSend As Boolean = False

    ''' <summary>
    ''' エラー通知メールを送信する際のSMTPサーバー名を指定してください
    ''' </summary>
    Public Shared Property ErrorMailsmtpHostName As String = String.Empty

    ''' <summary>
    ''' エラー通知メールを送信する際の宛先メールアドレスを指定してください
    ''' </summary>
    Public Shared Property ErrorMailtoAddressList As IList(Of String) = Nothing


    ''' <summary>
    ''' エラー通知メールを送信する際の送信元メールアドレスを指定してください
    ''' </summary>
    Public Shared Property ErrorMailfromAddress As String = String.Empty

    ''' <summary>
    ''' エラー通知メールを送信する際の件名を指定してください
    ''' </summary>
    Public Shared Property ErrorMailsubject As String = "障害通知"


    ''' <summary>
    ''' エラー通知メールを認証する際(smtpUsername)ならFalse
    ''' </summary>
    Public Shared Property ErrorMailuseDefaultCredentials As Boolean = False


    ''' <summary>
    ''' 認証が必要なメールサーバーならユーザーを指定
    ''' </summary>
    Public Shared Property ErrorMailsmtpUserName As String = String.Empty


    ''' <summary>
    ''' 認証が必要なメールサーバーならパスワードを指定
    ''' </summary>
    Public Shared Property ErrorMailsmtpPassword As String = String.Empty


    ''' <summary>
    ''' 通知メールをHTML形式で送信するならTrue
    ''' </summary>
    Public Shared Property ErrorMailisBodyHtml As Boolean = False


    ''' <summary>
    ''' MIMEのSubjectのエンコーディングを指定。
    ''' 日本語環境なら"ISO-2022-JP"が一般的
    ''' </summary>
    Public Shared Property ErrorMailsubjectEncoding As String = "ISO-2022-JP"


    ''' <summary>
    ''' MIMEのbodyのエンコーディングを指定。
    ''' 日本語環境なら"ISO-2022-JP"が一般的
    ''' </summary>
    Public Shared Property ErrorMailbodyEncoding As String = "ISO-2022-JP"

    ''' <summary>
    ''' メール送信完了通知届く設定NONE：届かない
    ''' </summary>
    Public Shared Property ErrorMaildeliveryNotificationOptions As Net.Mail.DeliveryNotificationOptions = Net.Mail.DeliveryNotificationOptions.None

    ''' <summary>
    ''' メール重要度
    ''' </summary>
    Public Shared Property ErrorMailpriority As System.Net.Mail.MailPriority = System.Net.Mail.MailPriority.High

    ''' <summary>
    ''' 通知メールへCCしたいメールアドレス
    ''' </summary>
    Public Shared Property ErrorMailccAddressList As IList(Of String) = Nothing

    ''' <summary>
    ''' 通知メールへBccしたいメールアドレス
    ''' </summary>
    Public Shared Property ErrorMailbccAddressList As IList(Of String) = Nothing

    ''' <summary>
    ''' 通知メールへ添付したいファイル
    ''' </summary>
    Public Shared Property ErrorMailattachementFileNames As IList(Of String) = Nothing


    ''' <summary>
    ''' 通知メールのポート
    ''' </summary>
    Public Shared Property ErrorMailsmtpPort As Integer = 25
#End Region


    ''' <summary>
    ''' デバッグログ
    ''' </summary>
    Public Shared Sub DebugOut(ByVal message As String, _
                               Optional ex As Exception = Nothing, _
                               Optional obj As Object = Nothing, _
                               Optional name As String = "", _
                               Optional nest As Integer = 0)
        ' The four level wrappers differ only in the LEVEL they pass. name labels the dumped obj,
        ' and nest sets how many levels of its properties and elements are walked; 0 gives only
        ' obj's own line.
        Out(LEVEL.DEBUG, message, ex, obj, name, nest)
        
    End Sub


    ''' <summary>
    ''' 情報ログ
    ''' </summary>
    Public Shared Sub InfoOut(ByVal message As String, _
                              Optional ex As Exception = Nothing, _
                              Optional obj As Object = Nothing, _
                              Optional name As String = "", _
                              Optional nest As Integer = 0)
        ' Goes through the same filter as the other levels, so it is dropped when LogOutLevel is
        ' WARN or ERROR.
        Out(LEVEL.INFO, message, ex, obj, name, nest)
    End Sub

    ''' <summary>
    ''' 警告レベルのログ
    ''' </summary>
    Public Shared Sub WarnOut(ByVal message As String, _
                              Optional ex As Exception = Nothing, _
                              Optional obj As Object = Nothing, _
                              Optional name As String = "", _
                              Optional nest As Integer = 0)
        Out(LEVEL.WARN, message, ex, obj, name, nest)
    End Sub

    ''' <summary>
    ''' エラーログ
    ''' </summary>
    Public Shared Sub ErrorOut(ByVal message As String, _
                                Optional ex As Exception = Nothing, _
                                Optional obj As Object = Nothing, _
                                Optional name As String = "", _
                                Optional nest As Integer = 0)
        ' ERROR is the only level that can trigger a mail, and only when ex is given and
        ' ErrorMailSend is True.
        Out(LEVEL.ERROR, message, ex, obj, name, nest)
    End Sub

    ''' <summary>
    ''' ログ出力処理実行部
    ''' </summary>
    Public Shared Sub Out(ByVal lv As LEVEL, ByVal message As String, _
                          Optional ex As Exception = Nothing, _
                          Optional obj As Object = Nothing, _
                          Optional name As String = "", _
                          Optional nest As Integer = 0)

        'ログを出力する設定なら
        If AllowLogOut AndAlso LogOutLevel <= lv Then

            '-------------------------------------------
            '出力文字列の生成
            '-------------------------------------------
            Dim log As String = String.Empty
            ' Declared outside the exception block so the mail step can reuse it. It keeps the
            ' text from before quotes are doubled, so the mail body shows quotes as they were
            ' written.
            Dim errorInformation As String = String.Empty
            Dim objectInformation As String = String.Empty


            'ログレベルに応じた出力フォーマットを設定  
            Select Case lv
                ' {0} receives the timestamp already wrapped in quotes, and {1} receives an
                ' opening quote plus the message with every quote doubled. For example, say "hi"
                ' becomes "say ""hi"" and is left open for the text that follows.
                Case LEVEL.DEBUG
                    log = Log_DEBUG_Template
                Case LEVEL.INFO
                    log = Log_INFO_Template
                Case LEVEL.WARN
                    log = Log_WARN_Template
                Case LEVEL.ERROR
                    log = Log_ERROR_Template
                Case Else
                    ' Reached only for a LEVEL value outside the four named members, such as one
                    ' cast from an integer. The bare format still gives the timestamp, a comma and
                    ' the message.
                    log = "{0},{1}"
            End Select

            'メッセージを追加（必須）
            log = String.Format(log, _
                                   """" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & """", _
                                   """" & Replace(message, """", """""") _
                                   )

            '例外情報を出力するなら、情報を出力
            If ex IsNot Nothing Then
                'エラー情報の取得
                errorInformation = GetErrorInformation(ex)
                ' Joined with CrLf, so one record spans several physical lines. A reader must
                ' honour quoted fields to keep it as a single record.
                log = log & vbCrLf & Replace(errorInformation, """", """""")
            End If

            'オブジェクト情報を出力するなら、情報を出力
            If obj IsNot Nothing Then
                'オブジェクト情報の取得
                objectInformation = GetObjectInformation(obj, name, nest)
                ' When both are given, the object dump follows the exception text.
                log = log & vbCrLf & Replace(objectInformation, """", """""")
            End If

            ' The message argument opened a double-quoted field. It is closed only here, so the
            ' multi-line exception and object text stays inside that one field. Quotes inside it
            ' are doubled.
            log = log & """"

            ' Any failure writing the file (bad path, locked file, no rights) is swallowed. The
            ' mail below is sent all the same.
            Try
                ' Threads that log at once take turns here, so none finds the file still open.
                SyncLock LogFileLock
                    ' ログ出力
                    Using sw As New StreamWriter(LogFilePath, True, System.Text.Encoding.Default)
                        ' Each call opens its own writer in append mode with the system default ANSI
                        ' code page.
                        sw.WriteLine(log)
                    End Using
                End SyncLock
            Catch ex2 As Exception
            End Try

            'エラー情報をメールで通知する設定なら
            If ex IsNot Nothing AndAlso lv = LEVEL.ERROR AndAlso ErrorMailSend Then

                ' A mail failure only loses the notification.
                Try
                    ' Runs after the file write and is synchronous, so a slow server delays the
                    ' caller but cannot stop the record being written. Each setting is read at the
                    ' time of the call.
                    Mail.SendMail(ErrorMailsmtpHostName, _
                                      ErrorMailtoAddressList, _
                                      ErrorMailfromAddress, _
                                      ErrorMailsubject, _
                                      errorInformation, _
                                      ErrorMailuseDefaultCredentials, _
                                      ErrorMailsmtpUserName, _
                                      ErrorMailsmtpPassword, _
                                      ErrorMailisBodyHtml, _
                                      ErrorMailbodyEncoding, _
                                      ErrorMailsubjectEncoding, _
                                      ErrorMaildeliveryNotificationOptions, _
                                      ErrorMailpriority, _
                                      ErrorMailccAddressList, _
                                      ErrorMailbccAddressList, _
                                      ErrorMailattachementFileNames, _
                                      ErrorMailsmtpPort)
                Catch ex2 As Exception
                    'エラー通知メール送付に失敗したらダメ元
                End Try

            End If

        End If
    End Sub


    ''' <summary>
    ''' 例外オブジェクトから情報を取得する
    ''' </summary>
    Public Shared Function GetErrorInformation(ByVal ex As Exception) As String
        ' Returns an empty string for Nothing, because the writer is then read without anything
        ' written to it. The method is public, so callers can format an exception without logging
        ' it.
        Dim result As String

        Dim count As Integer = 1

        Dim writer As New StringWriter()

        Try

            With writer

                If ex IsNot Nothing Then
                    'ネストしている例外を遡る
                    Dim tmpEx As Exception = ex
                    ' Walks the InnerException chain from the outermost exception inward. For
                    ' example, an exception that wraps one inner exception yields blocks No:1 and
                    ' No:2, separated by a line of 50 '=' characters.
                    While tmpEx IsNot Nothing

                        If count > 1 Then
                            .WriteLine(StrDup(50, "="))
                        End If

                        .WriteLine("No:" & count.ToString)

                        '例外型名
                        .WriteLine(tmpEx.GetType.Name)

                        ' 呼び出しスタック
                        .WriteLine("(呼び出しスタック)" & tmpEx.Source)

                        ' メッセージ
                        .WriteLine("(内部メッセージ  )" & tmpEx.Message)

                        ' 呼び出しメソッド
                        If Not IsNothing(tmpEx.TargetSite) Then
                            ' TargetSite is Nothing for an exception that was created but never
                            ' thrown, so it is checked before Name is read.
                            .WriteLine("(発生メソッド　　)" + tmpEx.TargetSite.Name())
                        Else
                            .WriteLine("(発生メソッド　　)不明です。")
                        End If

                        ' スタックトレース
                        .WriteLine("(スタックトレース)" & tmpEx.StackTrace)

                        ' 追加情報
                        If Not IsNothing(tmpEx.Data) Then
                            Dim data As String = String.Empty
                            ' Each Data entry becomes one line. Only entries after the first are
                            ' preceded by CrLf, so two entries give exactly two lines under one
                            ' heading.
                            For Each entry As DictionaryEntry In tmpEx.Data
                                data &= IIf(data <> String.Empty, vbCrLf, "").ToString
                                data &= String.Format("　 Key：{0} Value：{1}", entry.Key, entry.Value)
                            Next
                            .WriteLine("(追加情報　　　　)" & data)
                        Else
                            .WriteLine("(追加情報　　　　)追加情報はありません。")
                        End If

                        tmpEx = tmpEx.InnerException

                        count += 1

                    End While

                End If

            End With

            ' Reached only when the whole chain was written. A failure partway through discards
            ' the partial text and returns the fallback message instead.
            result = writer.ToString
        Catch ex2 As Exception
            '例外の取り出しに失敗した場合
            result = "例外情報の取得に失敗しました" & vbCrLf & _
                ex2.GetType().Name
        End Try

        Return result

    End Function

    ''' <summary>
    ''' オブジェクト情報を文字列にして取得する
    ''' </summary>
    Private Shared Function GetObjectInformation(ByVal obj As Object, _
                                                 ByVal name As String, _
                                                 ByVal nest As Integer) As String
        ' A fresh writer on every call keeps the dumps of concurrent log calls from mixing.
        Dim writer As New StringWriter()
        '再帰処理によりオブジェクト情報をダンプ
        GetObjectDump(writer, obj, name, nest)
        Return writer.ToString
    End Function


    ''' <summary>
    ''' オブジェクト情報再帰用関数
    ''' </summary>
    Private Shared Sub GetObjectDump(ByRef writer As StringWriter, _
                                  ByVal obj As Object, _
                                  ByVal name As String, _
                                  ByVal nest As Integer)

        With writer
            ' Each object writes its own line, with nest level, name, type name and ToString text,
            ' before any of its members. The output is therefore a depth-first listing.
            If Not obj Is Nothing Then

                'オブジェクト情報を出力
                .WriteLine(String.Format("(プロパティ[{0}]){1} As {2} = {3}", nest.ToString, name, obj.GetType().Name, obj))

                '再帰回数に達っしておらず、プリミティブ型でないなら再帰
                If nest > 0 AndAlso Not (TypeOf obj Is ValueType) Then

                    ' Each recursion passes nest - 1 and recursion stops at 0, so depth stays
                    ' bounded by the starting nest even when objects refer to each other. Value
                    ' types print one line only. An exception from a getter or the enumerator
                    ' silently ends this object's listing, and lines already written stay.
                    Try

                        '自身のプロパティ情報を再帰し、値を出力
                        For Each propertyInfo As PropertyInfo In obj.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)

                            'インデックス有りプロパティ以外なら
                            If propertyInfo.GetIndexParameters().Length = 0 Then
                                'プロパティ情報の再帰処理
                                GetObjectDump(writer, propertyInfo.GetValue(obj, Nothing), propertyInfo.Name, nest - 1)
                            Else
                                ' Indexed properties need index arguments, so reading them with
                                ' GetValue and Nothing cannot work; a notice line is written
                                ' instead.
                                .WriteLine(String.Format("{0} はインデックス付きプロパティなので取得できません", propertyInfo.Name))
                            End If

                        Next

                        'IEnumerableを実装している場合、要素の値も出力
                        If TypeOf obj Is IEnumerable Then

                            Dim cnt As Integer = 0

                            ' Elements are labelled name[index] in enumeration order. For example,
                            ' a List(Of Integer) holding 5 and 7, named L and dumped at nest 1,
                            ' prints L at level 1; its Capacity and Count lines and the Item
                            ' notice; then L[0] and L[1] at level 0.
                            For Each element As Object In DirectCast(obj, IEnumerable)
                                'コレクション要素の表示
                                If element IsNot Nothing Then
                                    GetObjectDump(writer, element, String.Format("{0}[{1}]", name, cnt), nest - 1)
                                Else
                                    ' A Nothing element gets a line without a type name, in the
                                    ' same form as a Nothing property.
                                    .WriteLine(String.Format("(プロパティ[{0}]){1} = Nothing", nest.ToString, String.Format("{0}[{1}]", name, cnt)))
                                End If
                                cnt += 1
                            Next

                        End If
                    Catch ex As Exception
                        'オプジェクト情報の解析に失敗した場合
                    Finally

                    End Try
                End If
            Else
                'NULL参照なら
                .WriteLine(String.Format("(プロパティ[{0}]){1} = Nothing", nest.ToString, name))
            End If
        End With
    End Sub


End Class
