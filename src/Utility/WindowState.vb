' Persists a window's left-top position and size as integer keys in one INI section per window
' name, and reads them back with caller-supplied defaults. The constructor builds the section name
' and loads the INI stream, which every property and save method then shares. Each save method
' adds its keys, writes the stream out, and loads it again, so later reads see the stored values.
Imports System.Drawing

Namespace Utility


    ''' <summary>
    ''' フォーム（VBの用語ではWindowを使っている）の状況を記録保持するクラス
    ''' </summary>
    Public Class WindowState

        ''' <summary>
        ''' Format pattern for the section name: window name "Main" gives section
        ''' "WINDOW_STATE_Main", so each window keeps its own four keys.
        ''' </summary>
        Private Const SECTION_NAME As String = "WINDOW_STATE_{0}"
        Private Const WINDOW_X As String = "WINDOW_X"
        Private Const WINDOW_Y As String = "WINDOW_Y"
        Private Const WINDOW_WIDTH As String = "WINDOW_WIDTH"
        Private Const WINDOW_HEIGHT As String = "WINDOW_HEIGHT"

        ''' <summary>
        ''' Created and loaded in the constructor; every read and write in this class goes through
        ''' this one stream.
        ''' </summary>
        Protected inis As IO.IniStream = Nothing  '設定の保存先
        Protected _selectedWindowName As String = ""  'このインスタンスの対象型名称
        Protected sectionName As String = ""

        '-------------------------------------------------
        'Sub/Func
        Public ReadOnly Property SelectedWidnowName() As String
            Get
                Return _selectedWindowName
            End Get
        End Property

        ''' <summary>
        ''' ウィンドウ位置を取得する
        ''' </summary>
        ''' <param name="def_x">左の座標</param>
        ''' <param name="def_y">上の座標</param>
        ''' <returns>ウィンドウの左上座標</returns>
        Public ReadOnly Property WindowPosition(Optional ByVal def_x As Integer = 0, _
                                                Optional ByVal def_y As Integer = 0) As Point
            Get
                ' The def_x and def_y arguments are passed through as the default values for
                ' GetValueToInteger, so callers choose the fallback position.
                Dim x As Integer = inis.GetValueToInteger(sectionName, WINDOW_X, def_x)
                Dim y As Integer = inis.GetValueToInteger(sectionName, WINDOW_Y, def_y)
                Return New Point(x, y)
            End Get
        End Property

        ''' <summary>
        ''' ウィンドウサイズを取得する
        ''' </summary>
        ''' <param name="def_width">横幅</param>
        ''' <param name="def_height">高さ</param>
        ''' <returns>ウィンドウの横幅と高さ</returns>
        Public ReadOnly Property WindowSize(Optional ByVal def_width As Integer = 0, _
                                              Optional ByVal def_height As Integer = 0) As Point
            Get
                Dim width As Integer = inis.GetValueToInteger(sectionName, WINDOW_WIDTH, def_width)
                Dim height As Integer = inis.GetValueToInteger(sectionName, WINDOW_HEIGHT, def_height)
                ' The size comes back as a Point, with X holding the width and Y holding the
                ' height.
                Return New Point(width, height)
            End Get
        End Property

        '-------------------------------------------------
        'New
        Public Sub New(ini_filename As String, window_name As String)
            inis = New IO.IniStream(ini_filename)
            inis.Load()

            _selectedWindowName = window_name
            ' Built once here, so every later read and write uses the same section.
            sectionName = String.Format(SECTION_NAME, window_name)
        End Sub

        Public Sub SavePosition(ByVal x As Integer, ByVal y As Integer)
            inis.Add(Me.sectionName, WINDOW_X, CStr(x))
            inis.Add(Me.sectionName, WINDOW_Y, CStr(y))
            ' Reloads right after saving, keeping the in-memory stream in step with the written
            ' file.
            inis.Save("")
            inis.Load()
        End Sub

        Public Sub SaveSize(ByVal w As Integer, ByVal h As Integer)
            inis.Add(Me.sectionName, WINDOW_WIDTH, CStr(w))
            inis.Add(Me.sectionName, WINDOW_HEIGHT, CStr(h))
            inis.Save("")
            inis.Load()
        End Sub

        ''' <summary>
        ''' Writes all four keys with a single save and reload, unlike calling SavePosition and
        ''' SaveSize one after the other.
        ''' </summary>
        Public Sub Save(ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
            inis.Add(Me.sectionName, WINDOW_X, CStr(x))
            inis.Add(Me.sectionName, WINDOW_Y, CStr(y))
            inis.Add(Me.sectionName, WINDOW_WIDTH, CStr(w))
            inis.Add(Me.sectionName, WINDOW_HEIGHT, CStr(h))
            inis.Save("")
            inis.Load()
        End Sub

    End Class

End Namespace
