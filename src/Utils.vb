''' <summary>
'''     ユーティリティクラス
''' </summary>
''' <remarks></remarks>
Public Class Utils
    '============================================================
    '　機能：先頭に区切り文字を追加
    '　戻値：編集後の文字列
    '============================================================
    Public Shared Function AddBackslashStartsWith(ByVal str As String, _
                                                  ByVal separator As String) As String
        ' A null str throws here. Otherwise the separator is prepended only when it is missing,
        ' e.g. "a\b" with "\" gives "\a\b" and "\a" stays "\a".
        If (str.StartsWith(separator) = False) Then
            str = separator & str
        End If
        Return str
    End Function

    '============================================================
    '　機能：先頭の区切り文字を削除
    '　戻値：編集後の文字列
    '============================================================
    Public Shared Function RemoveBackslashStartsWith(ByVal str As String, _
                                                     ByVal separator As String) As String
        If (str.StartsWith(separator) = True) Then
            ' Remove(0, 1) always drops exactly one character, e.g. "\a\b" with "\" gives "a\b",
            ' and "\\a" gives "\a", so only one leading separator is taken off per call.
            str = str.Remove(0, 1)
        End If
        Return str
    End Function

    '============================================================
    '　機能：末尾に区切り文字を追加
    '　戻値：編集後の文字列
    '============================================================
    Public Shared Function AddBackslashEndsWith(ByVal str As String, _
                                                ByVal separator As String) As String
        If (str.EndsWith(separator) = False) Then
            ' Appends once only, so "C:\dir" and "C:\dir\" both give "C:\dir\"; callers rely on
            ' this to join a folder and a file name.
            str = str & separator
        End If
        Return str
    End Function

    '============================================================
    '　機能：末尾の区切り文字を削除
    '　戻値：編集後の文字列
    '============================================================
    Public Shared Function RemoveBackslashEndsWith(ByVal str As String, _
                                                   ByVal separator As String) As String
        If (str.EndsWith(separator) = True) Then
            ' Drops exactly one trailing character, e.g. "C:\dir\" with "\" gives "C:\dir".
            str = str.Substring(0, str.Length - 1)
        End If
        Return str
    End Function

    '============================================================
    '　機能：半角チェック
    '　戻値：True = 全て半角 , False = 半角以外あり
    '============================================================
    Public Shared Function IsHalf(ByVal str As String) As Boolean
        ' The pattern allows ASCII letters, digits, the symbol ranges !-/, :-@, [-` and {-~, and
        ' ¥. The + needs at least one character, so an empty string returns False, and a space
        ' anywhere also gives False.
        Return System.Text.RegularExpressions.Regex.IsMatch(str, _
                                                            "^[a-zA-Z0-9!-/:-@¥[-`{-~]+$")
    End Function

    '============================================================
    '　機能：読み取り専用ファイルであればチェックを外す
    '　戻値：True = 成功 , False = 失敗
    '============================================================
    Public Shared Function CheckReadOnlyFile(ByVal path As String) As Boolean
        Try
            ' Tests only the ReadOnly bit. A file that is not read-only is left as is and still
            ' returns True.
            If ((System.IO.File.GetAttributes(path) And _
                        System.IO.FileAttributes.ReadOnly) = _
                            System.IO.FileAttributes.ReadOnly) Then
                ' Rereads the attributes and masks out only ReadOnly, so Hidden, Archive and the
                ' other flags are kept.
                System.IO.File.SetAttributes(path, _
                        (System.IO.File.GetAttributes(path) And Not _
                            System.IO.FileAttributes.ReadOnly))
            End If
            Return True
        Catch ex As Exception
            ' Any failure, such as a missing file or denied access, becomes False rather than an
            ' exception.
            Return False
        End Try
    End Function
End Class
