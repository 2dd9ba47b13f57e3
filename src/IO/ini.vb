' Reads and writes INI-style settings files in Shift-JIS, holding them in memory as a dictionary
' of section names that each map key names to raw string values. Load fills that map from the file
' named by Filename, merging into whatever is already held. The typed getters convert values on
' request and fall back to a caller-supplied default when a section, key or conversion is missing.
' Add edits the map, Save rewrites the whole file from it, and Clear empties both the map and the
' file name. Load failures, and a Save with no name at all, surface as LoadIniException.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

Namespace IO
''' <summary>
''' Iniファイルを扱うクラス
''' </summary>
''' <remarks></remarks>
Public Class IniStream
    '文字コードはShift-JIS

    '****************************************
    'メンバ
    '****************************************
    Private _filename As String = ""
    'ディクショナリを2次元的に使用
    'IniData -> Key:セクション名   Value:Dictionary
    '   Dictionary -> Key:キー名 Value:値
    Private iniData As Dictionary(Of String, Dictionary(Of String, String)) = Nothing

    '****************************************
    'プロパティ
    '****************************************
    ''' <summary>
    ''' Iniファイル名
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Filename() As String
        Get
            Return _filename
        End Get
        Set(ByVal value As String)
            _filename = value
        End Set
    End Property

    '****************************************
    'コンストラクタ
    '****************************************
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        iniData = New Dictionary(Of String, Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' コンストラクタ(インスタンス生成時にファイル名を指定する)
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal filename As String)
        _filename = filename
        iniData = New Dictionary(Of String, Dictionary(Of String, String))
        ' The constructor loads immediately, so a blank or nonexistent file name makes New throw
        ' LoadIniException.
        Load()
    End Sub


    '****************************************
    'メソッド
    '****************************************
    ''' <summary>
    ''' Iniファイルをロードする
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Load()
        If _filename.Trim = "" Then
            Throw New LoadIniException("INIファイル名が設定されていません。")
        End If
        If File.Exists(_filename) = False Then
            Throw New LoadIniException("存在しないINIファイルです。")
        End If

        ' Errors while reading raise LoadIniException, and entries parsed before the failure stay loaded.
        Try
            ' Each line is trimmed first, so indented comments and headers are still recognised.
            ' Lines before the first header, and lines without "=", are ignored because the key
            ' branch below requires a current section.
            Using sr As New StreamReader(_filename, System.Text.Encoding.GetEncoding("Shift-JIS"))
                Dim line As String = ""   '行データ
                Dim section As String = ""  'セクション名
                Dim sectionPattern As String = "^\[.*\]$"

                While sr.EndOfStream = False
                    line = sr.ReadLine.Trim  '1行読み込み

                    'コメント行は無視
                    If line.IndexOf(";") = 0 Then Continue While

                    'セクション判定
                    If Regex.IsMatch(line, sectionPattern) Then
                        ' For "[Main]" the lazy match yields "Main"; for "[a]b]", which the header
                        ' pattern also accepts, it yields "a". A repeated header reuses the
                        ' existing section, so its keys merge.
                        section = GetSandwichedString(line, "[", "]")
                        If section.Trim = "" Then
                            Continue While
                        Else
                            'まだセクションが登録されていなければ追加
                            If iniData.ContainsKey(section) = False Then
                                iniData(section) = New Dictionary(Of String, String)
                            End If
                        End If
                    Else
                        If section <> "" AndAlso line.Contains("=") Then
                            'セクション内なので、キーと値。
                            Dim key As String = line.Substring(0, line.IndexOf("="))
                            Dim data As String = line.Substring(line.IndexOf("=") + 1, line.Length - (line.IndexOf("=") + 1))

                            With iniData(section)
                                .Item(key) = data
                            End With
                        End If
                    End If
                End While
            End Using
        Catch ex As Exception
            '読み込みに失敗
            Throw New LoadIniException(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' GetSandwichedString
    ''' 指定された文字列をデリミタとみなしてその間の文字列を取得します。
    ''' </summary>
    ''' <param name="target">目的の文字列</param>
    ''' <param name="start">前方のデリミタ</param>
    ''' <param name="finish">後方のデリミタ</param>
    ''' <returns></returns>
    Private Function GetSandwichedString(ByVal target As String, ByVal start As String, ByVal finish As String) As String

        'パラメータチェック
        If (String.IsNullOrEmpty(target) = True) Then Return ""
        If (String.IsNullOrEmpty(start) = True) Then Return ""
        If (String.IsNullOrEmpty(finish) = True) Then Return ""

        'エスケープ
        start = Regex.Escape(start)
        finish = Regex.Escape(finish)

        Dim ret As String '戻り値
        Dim pattern As String   '正規表現パターン
        ' Escaping lets "[" and "]" match literally. The lazy group stops at the first closing
        ' delimiter, only the first match is returned, and "" is returned when nothing matches.
        pattern = String.Format("{0}(?<ret>.*?){1}", start, finish)

        'デリミタで挟まれた部分を文字列を返す
        Dim regexObj As New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim list As MatchCollection = regexObj.Matches(target)
        For Each m As Match In list
            ret = m.Groups("ret").Value
            Return ret
        Next

        Return ""

    End Function

    ''' <summary>
    ''' 文字列取得
    ''' </summary>
    ''' <param name="section">セクション</param>
    ''' <param name="name">対象項目</param>
    ''' <param name="default_value">取得できなかったときに返すデフォルト値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueToString(ByVal section As String, ByVal name As String, Optional ByVal default_value As String = "") As String
        ' Section and key lookups are exact and case-sensitive; the stored string is returned as
        ' read, with no trimming or conversion.
        If iniData.ContainsKey(section) = False Then Return default_value
        With iniData(section)
            If .ContainsKey(name) = False Then Return default_value
            Return .Item(name)
        End With
    End Function

    ''' <summary>
    ''' 整数取得
    ''' </summary>
    ''' <param name="section">セクション</param>
    ''' <param name="name">対象項目</param>
    ''' <param name="default_value">取得できなかったときに返すデフォルト値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueToInteger(ByVal section As String, ByVal name As String, Optional ByVal default_value As Integer = 0) As Integer
        If iniData.ContainsKey(section) = False Then Return default_value
        With iniData(section)
            If .ContainsKey(name) = False Then Return default_value
            ' IsNumeric accepts forms that Integer.TryParse rejects, so "1.5" or "1,000" pass this
            ' check yet still return the default.
            If IsNumeric(.Item(name)) = False Then Return default_value
            Dim ret As Integer = default_value
            ' TryParse sets ret to 0 on failure, so the default has to be restored here.
            If Integer.TryParse(.Item(name), ret) = False Then
                ret = default_value
            End If
            Return ret
        End With
    End Function

    ''' <summary>
    ''' 小数点取得
    ''' </summary>
    ''' <param name="section">セクション</param>
    ''' <param name="name">対象項目</param>
    ''' <param name="default_value">取得できなかったときに返すデフォルト値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueToDecimal(ByVal section As String, ByVal name As String, Optional ByVal default_value As Decimal = 0) As Decimal
        If iniData.ContainsKey(section) = False Then Return default_value
        With iniData(section)
            If .ContainsKey(name) = False Then Return default_value
            If IsNumeric(.Item(name)) = False Then Return default_value
            Dim ret As Decimal = default_value
            ' Under a culture using "," and ".", Decimal.TryParse accepts thousands separators and
            ' a decimal point, so "1,000" gives 1000 and "2.5" gives 2.5. Text that IsNumeric
            ' rejects, such as "abc", returns the default.
            If Decimal.TryParse(.Item(name), ret) = False Then
                ret = default_value
            End If
            Return ret
        End With
    End Function

    ''' <summary>
    ''' ブーリアン取得
    ''' </summary>
    ''' <param name="section">対象セクション</param>
    ''' <param name="name">対象項目</param>
    ''' <param name="default_value">取得できなかったときに返すデフォルト値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValueToBoolean(ByVal section As String, ByVal name As String, Optional ByVal default_value As Boolean = False) As Boolean
        If iniData.ContainsKey(section) = False Then Return default_value
        With iniData(section)
            If .ContainsKey(name) = False Then Return default_value
            '数値化できないデータをブーリアン型と解釈する
            Dim target As String = .Item(name)
            ' Non-numeric text is compared through ToUpper, so "true" and "False" both work, while
            ' words such as "yes" return the default.
            If IsNumeric(target) = False Then
                'TRUE/FALSEで表記されていればそのように返す。それ以外はデフォルト値を返す
                If target.ToUpper = "TRUE" Then
                    Return True
                ElseIf target.ToUpper = "FALSE" Then
                    Return False
                Else
                    Return default_value
                End If
            End If
            '数値データがあれば、1 -> true, それ以外 -> falseとみなす
            If CInt(target) = 1 Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' データ追加
    ''' 指定されたセクション、キー名が存在しない場合は新規作成する
    ''' </summary>
    ''' <param name="section">追加場所のセクション名</param>
    ''' <param name="name">追加場所のキー名</param>
    ''' <param name="value">追加するデータ</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal section As String, ByVal name As String, ByVal value As String)
        ' A missing section is created on demand and an existing key's value is replaced; nothing
        ' reaches disk until Save.
        If iniData.ContainsKey(section) = False Then iniData(section) = New Dictionary(Of String, String)
        With iniData(section)
            .Item(name) = value
        End With
    End Sub

    ''' <summary>
    ''' Iniファイルへの書き込みを行う
    ''' </summary>
    ''' <param name="ini_filename">ファイル名(省略時には、フィールド値を使用)</param>
    ''' <remarks></remarks>
    Public Sub Save(Optional ByVal ini_filename As String = "")

        '保存時により優先度が高いのは引数のファイル名。次に使うのがメンバにセットしてあるファイル名
        If ini_filename = "" Then
            ' Only a blank stored name throws here. A name passed as the argument is used for this
            ' save only and leaves Filename unchanged.
            If _filename.Trim = "" Then
                Throw New LoadIniException("ファイル名が指定されていません。")
            End If
            ini_filename = _filename
        End If

        '全てのデータに対して全ての行を出力
        Using sw As New StreamWriter(ini_filename, False, System.Text.Encoding.GetEncoding("Shift-JIS"))
            For Each sct As String In iniData.Keys
                sw.WriteLine("[" & sct & "]")
                For Each key As String In iniData(sct).Keys
                    sw.WriteLine(key & "=" & iniData(sct).Item(key))
                Next
                sw.WriteLine("")
            Next
        End Using
    End Sub

    ''' <summary>
    ''' 初期化
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        ' After Clear, Save without an argument throws until Filename is set again, and Load
        ' throws for the blank name.
        _filename = ""
        iniData.Clear()
    End Sub

End Class

''' <summary>
''' Iniファイルを読み込みに失敗した場合の例外クラス
''' </summary>
''' <remarks></remarks>
Public Class LoadIniException
    Inherits ApplicationException

    ''' <summary>
    ''' Thrown by Load for a blank or missing file and for read errors, and by Save when no file
    ''' name is available.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace
