'*****************************************************
' Windows の kernel32 プロファイル API の代替 (stand-in)
' このマシンには kernel32 がないため、Module1 が呼ぶ
' GetPrivateProfileString / WritePrivateProfileString を同じ名前・引数で置き換える。
' ファイルは [セクション] / キー=値 形式 (UTF-8)。パスの "\" はフォルダ区切りとして扱う。
'*****************************************************
Module Kernel32Profile

    'セクションのキーの値を取得する (ファイル・セクション・キーがなければ lpDefault)
    Function GetPrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
        Dim sValue As String = If(lpDefault, "")
        Dim lines As List(Of String) = ReadProfile(lpFileName)
        Dim iKey As Integer = FindKey(lines, FindSection(lines, lpApplicationName), lpKeyName)
        If iKey >= 0 Then
            sValue = lines(iKey).Substring(lines(iKey).IndexOf("="c) + 1).Trim()
            '値を囲む引用符は取り除く
            If sValue.Length >= 2 AndAlso (sValue(0) = """"c OrElse sValue(0) = "'"c) AndAlso sValue(sValue.Length - 1) = sValue(0) Then
                sValue = sValue.Substring(1, sValue.Length - 2)
            End If
        End If
        If sValue.Length > nSize - 1 Then
            sValue = sValue.Substring(0, Math.Max(nSize - 1, 0))
        End If
        lpReturnedString.Length = 0
        lpReturnedString.Append(sValue)
        Return sValue.Length
    End Function

    'キーの値を書き換える (キー、セクションがなければ追加する。他の行はそのまま)
    Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
        Dim lines As List(Of String) = ReadProfile(lpFileName)
        Dim iSection As Integer = FindSection(lines, lpApplicationName)
        Dim sLine As String = lpKeyName & "=" & lpString
        Dim iKey As Integer = FindKey(lines, iSection, lpKeyName)
        If iSection < 0 Then
            lines.Add("[" & lpApplicationName & "]")
            lines.Add(sLine)
        ElseIf iKey >= 0 Then
            lines(iKey) = sLine
        Else
            'セクションの最後の行 (空行を除く) の後に追加する
            Dim iLast As Integer = iSection
            For i As Integer = iSection + 1 To lines.Count - 1
                If IsSection(lines(i)) Then Exit For
                If lines(i).Trim() <> "" Then iLast = i
            Next
            lines.Insert(iLast + 1, sLine)
        End If
        IO.File.WriteAllLines(ProfilePath(lpFileName), lines, New System.Text.UTF8Encoding(False))
        Return 1
    End Function

    Private Function ProfilePath(ByVal lpFileName As String) As String
        Return lpFileName.Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Private Function ReadProfile(ByVal lpFileName As String) As List(Of String)
        If IO.File.Exists(ProfilePath(lpFileName)) Then
            Return New List(Of String)(IO.File.ReadAllLines(ProfilePath(lpFileName), System.Text.Encoding.UTF8))
        End If
        Return New List(Of String)
    End Function

    Private Function IsSection(ByVal sLine As String) As Boolean
        Return sLine.Trim().StartsWith("[") AndAlso sLine.Contains("]")
    End Function

    'セクション見出しの行 (なければ -1)
    Private Function FindSection(ByVal lines As List(Of String), ByVal sSection As String) As Integer
        For i As Integer = 0 To lines.Count - 1
            If IsSection(lines(i)) Then
                Dim sName As String = lines(i).Trim()
                If String.Equals(sName.Substring(1, sName.IndexOf("]"c) - 1).Trim(), sSection, StringComparison.OrdinalIgnoreCase) Then Return i
            End If
        Next
        Return -1
    End Function

    'セクション内のキーの行 (なければ -1)
    Private Function FindKey(ByVal lines As List(Of String), ByVal iSection As Integer, ByVal sKey As String) As Integer
        If iSection < 0 Then Return -1
        For i As Integer = iSection + 1 To lines.Count - 1
            If IsSection(lines(i)) Then Exit For
            Dim j As Integer = lines(i).IndexOf("="c)
            If j > 0 AndAlso String.Equals(lines(i).Substring(0, j).Trim(), sKey, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

End Module
