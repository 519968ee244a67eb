''' <summary>
''' Adds or removes a separator at the start or end of a string and returns the result, leaving
''' input that already fits unchanged. A str of Nothing throws NullReferenceException at the first
''' check.
''' </summary>
Public Class Utilities

    Public Shared Function AddBackslashStartsWith(ByVal str As String, ByVal separator As String) As String

        If Not str.StartsWith(separator) Then '与えられた文字列がseparatorで始まらないなら
            str = separator & str   'separatorを追加
        End If

        Return str

    End Function

    Public Shared Function RemoveBackslashStartsWith(ByVal str As String, ByVal separator As String) As String

        If str.StartsWith(separator) Then '与えられた文字列がseparatorで始まるなら
            ' Removes exactly one character; for example, "\logs" with "\" gives "logs".
            str = str.Remove(0, 1)   'separatorを削除
        End If

        Return str

    End Function

    Public Shared Function AddBackslashEndsWith(ByVal str As String, ByVal separator As String) As String

        If Not str.EndsWith(separator) Then '与えられた文字列がseparatorで終わらないなら
            str = str & separator   'separatorを追加
        End If

        Return str

    End Function

    ''' <summary>
    ''' Ends a folder path with the platform's separator, so that file names can be appended.
    ''' </summary>
    Public Shared Function AddBackslashEndsWith(ByVal str As String) As String
        ' The Char separator is widened to a String for the two-argument overload.
        Return AddBackslashEndsWith(str, IO.Path.DirectorySeparatorChar)
    End Function

    Public Shared Function RemoveBackslashEndsWith(ByVal str As String, ByVal separator As String) As String
        If str.EndsWith(separator) Then '与えられた文字列がseparatorで終わるなら
            str = str.Substring(0, str.Length - 1)  'separatorの抹消
        End If

        Return str

    End Function
End Class
