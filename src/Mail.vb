' Builds and sends one SMTP mail from plain strings and string lists. The list overload fills a
' MailMessage with recipients, attachments, encodings, priority and content. It then sends the
' message through an SmtpClient set up with host, port and credentials. The single-address
' overload wraps its address in a one-element list and calls the list overload. The two private
' helpers turn string lists into address and attachment entries and skip Nothing or empty lists.
' Exceptions from parsing addresses, opening attachments, looking up encodings or sending
' propagate to the caller.
Imports System.Net.Mail

''' <summary>
''' Mail関連クラス
''' </summary>
Public Class Mail

    ''' <summary>
    ''' メール送信。
    ''' </summary>
    ''' <param name="smtpHostName">メールサーバーの名前を指定してください</param>
    ''' <param name="toAddressList">emailアドレスを指定</param>
    ''' <param name="fromAddress">送信元のemailアドレスを指定してください</param>
    ''' <param name="subject">件名</param>
    ''' <param name="body">本文を指定してください</param>
    ''' <param name="ccAddressList">emailアドレスを指定</param>
    ''' <param name="bccAddressList">emailアドレスを指定</param>
    ''' <param name="attachementFileNames">添付したいファイルのパスを指定</param>
    Public Overloads Shared Sub SendMail(ByVal smtpHostName As String, _
                                ByVal toAddressList As IList(Of String), _
                                ByVal fromAddress As String, _
                                ByVal subject As String, _
                                ByVal body As String, _
                                Optional ByVal useDefaultCredentials As Boolean = True, _
                                Optional ByVal smtpUserName As String = "", _
                                Optional ByVal smtpPassword As String = "", _
                                Optional ByVal isBodyHtml As Boolean = False, _
                                Optional ByVal bodyEncoding As String = "ISO-2022-JP", _
                                Optional ByVal subjectEncoding As String = "ISO-2022-JP", _
                                Optional ByVal deliveryNotificationOptions As DeliveryNotificationOptions = DeliveryNotificationOptions.None, _
                                Optional ByVal priority As MailPriority = MailPriority.Normal, _
                                Optional ByVal ccAddressList As IList(Of String) = Nothing, _
                                Optional ByVal bccAddressList As IList(Of String) = Nothing, _
                                Optional ByVal attachementFileNames As IList(Of String) = Nothing, _
                                Optional ByVal smtpPort As Integer = 25)


        'メールメッセージオブジェクトの生成
        ' The attachments are disposed with it, which closes their files even on a runtime whose
        ' MailMessage.Dispose leaves them open.
        Using msg As New MailMessage(), attachments As AttachmentCollection = msg.Attachments

            'メッセージに色々設定
            With msg

                '送受信系
                setAddressCollection(.To, toAddressList)
                ' The MailAddress constructor throws on text that is not a valid address, so a bad
                ' sender stops the call before anything is sent.
                .From = New MailAddress(fromAddress)
                setAddressCollection(.CC, ccAddressList)
                setAddressCollection(.Bcc, bccAddressList)
                ' Attachment files are opened here, before any network activity, so a missing file
                ' fails the call before a connection is made.
                setAttachmentCollection(.Attachments, attachementFileNames)

                '文字エンコード系
                .SubjectEncoding = System.Text.Encoding.GetEncoding(subjectEncoding)
                ' Encoding names are looked up through Encoding.GetEncoding, which throws
                ' ArgumentException for an unknown name before sending starts.
                .BodyEncoding = System.Text.Encoding.GetEncoding(bodyEncoding)

                '送信状況系
                .IsBodyHtml = isBodyHtml
                .DeliveryNotificationOptions = deliveryNotificationOptions
                .Priority = priority

                '内容系
                .Subject = subject
                .Body = body

            End With

            ' A new client is created for each message and disposed after Send, so no connection
            ' is reused across calls.
            Using sc As New SmtpClient()

                '送信設定
                With sc

                    .Host = smtpHostName
                    .Port = smtpPort

                    '送信者認証
                    .UseDefaultCredentials = useDefaultCredentials

                    ' Setting UseDefaultCredentials replaces the Credentials value, so the
                    ' explicit user name and password must be assigned after it. With default
                    ' credentials, smtpUserName and smtpPassword are ignored.
                    If useDefaultCredentials = False Then
                        .Credentials = New Net.NetworkCredential(smtpUserName, smtpPassword)
                    End If

                    'メール送信実施
                    .Send(msg)

                End With
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' メール送信。
    ''' </summary>
    ''' <param name="smtpHostName">メールサーバーの名前を指定してください</param>
    ''' <param name="toAddress">emailアドレスを指定</param>
    ''' <param name="fromAddress">送信元のemailアドレスを指定してください</param>
    ''' <param name="subject">件名</param>
    ''' <param name="body">本文を指定してください</param>
    ''' <param name="ccAddressList">emailアドレスを指定</param>
    ''' <param name="bccAddressList">emailアドレスを指定</param>
    ''' <param name="attachementFileNames">添付したいファイルのパスを指定</param>
    Public Overloads Shared Sub SendMail(ByVal smtpHostName As String, _
                                ByVal toAddress As String, _
                                ByVal fromAddress As String, _
                                ByVal subject As String, _
                                ByVal body As String, _
                                Optional ByVal useDefaultCredentials As Boolean = True, _
                                Optional ByVal smtpUserName As String = "", _
                                Optional ByVal smtpPassword As String = "", _
                                Optional ByVal isBodyHtml As Boolean = False, _
                                Optional ByVal bodyEncoding As String = "ISO-2022-JP", _
                                Optional ByVal subjectEncoding As String = "ISO-2022-JP", _
                                Optional ByVal deliveryNotificationOptions As DeliveryNotificationOptions = DeliveryNotificationOptions.None, _
                                Optional ByVal priority As MailPriority = MailPriority.Normal, _
                                Optional ByVal ccAddressList As IList(Of String) = Nothing, _
                                Optional ByVal bccAddressList As IList(Of String) = Nothing, _
                                Optional ByVal attachementFileNames As IList(Of String) = Nothing, _
                                Optional ByVal smtpPort As Integer = 25)

        Dim addressList As New List(Of String)

        ' Wrapping the single address lets both overloads share one send path. toAddress is parsed
        ' by MailAddress later, inside the list overload.
        addressList.Add(toAddress)

        Mail.SendMail(smtpHostName, _
          addressList, _
          fromAddress, _
          subject, _
          body, _
          useDefaultCredentials, _
          smtpUserName, _
          smtpPassword, _
          isBodyHtml, _
          bodyEncoding, _
          subjectEncoding, _
          deliveryNotificationOptions, _
          priority, _
          ccAddressList, _
          bccAddressList, _
          attachementFileNames,
          smtpPort)
    End Sub

    ''' <summary>
    ''' Parses each string into a MailAddress in list order. One malformed entry throws and stops
    ''' the whole send, while Nothing or an empty list adds no recipients.
    ''' </summary>
    Private Shared Sub setAddressCollection(ByVal addressCollection As System.Net.Mail.MailAddressCollection, ByVal addressList As IList(Of String))
        If addressCollection Is Nothing Then
            Exit Sub
        End If

        If addressList Is Nothing Then
            Exit Sub
        End If

        If addressList.Count < 1 Then
            Exit Sub
        End If

        For i = 0 To addressList.Count - 1
            addressCollection.Add(New System.Net.Mail.MailAddress(addressList.Item(i)))
        Next

    End Sub

    ''' <summary>
    ''' Attaches each path as a file attachment in list order, skipping Nothing or empty lists in
    ''' the same way as the address helper.
    ''' </summary>
    Private Shared Sub setAttachmentCollection(ByVal attachementCollection As System.Net.Mail.AttachmentCollection, ByVal attachementFileNames As IList(Of String))
        If attachementCollection Is Nothing Then
            Exit Sub
        End If

        If attachementFileNames Is Nothing Then
            Exit Sub
        End If

        If attachementFileNames.Count < 1 Then
            Exit Sub
        End If


        For i = 0 To attachementFileNames.Count - 1
            attachementCollection.Add(New System.Net.Mail.Attachment(attachementFileNames.Item(i)))
        Next
    End Sub

End Class
