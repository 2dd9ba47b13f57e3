' Writes timestamped log lines to a shared file, optionally listing the chain of calling method
' names, and can delete that file. The file name, text encoding and footprint switch are shared
' state that is read on each write, so changing them affects every later call in the process. Both
' Write overloads build the same line: the time, then the method names joined by colons, then the
' message. They append it to the file and swallow any failure so logging cannot interrupt the
' caller.
Imports System.IO
Imports System.Text
Imports System.Collections.Generic
Imports System.Diagnostics
Namespace IO
Public Class Log

    ''' <summary>
    ''' ログファイル名
    ''' </summary>
    Private Shared _logFileName As String = "log.log"
    ''' <summary>
    ''' ログファイル名プロパティ
    ''' </summary>
    Public Shared Property FileName() As String
        Get
            Return _logFileName
        End Get
        Set(ByVal value As String)
            _logFileName = value
        End Set
    End Property

    ''' <summary>
    ''' 使用する文字コード
    ''' </summary>
    Private Shared _encoding As Encoding = Nothing
    ''' <summary>
    ''' 使用する文字コードプロパティ
    ''' </summary>
    Public Shared Property Encoding() As Encoding
        Get
            Return _encoding
        End Get
        Set(ByVal value As Encoding)
            _encoding = value
        End Set
    End Property

    ''' <summary>
    ''' シェアードコンストラクタ
    ''' </summary>
    Shared Sub New()

        ' UTF-8 without a byte order mark; if Encoding is later set to Nothing, every write fails
        ' silently.
        Encoding = New System.Text.UTF8Encoding(False)
    End Sub

    ''' <summary>
    ''' 足跡を書き込むか
    ''' </summary>
    Public Shared _writeFootprints As Boolean = True
    ''' <summary>
    ''' ログを書き込むときにメソッド呼び出しの痕跡も同時に記録するかどうか
    ''' </summary>
    Public Shared Property WriteFootprints() As Boolean
        Get
            Return _writeFootprints
        End Get
        Set(ByVal value As Boolean)
            _writeFootprints = value
        End Set
    End Property

    ''' <summary>
    ''' ログ書き込み - 文字列
    ''' </summary>
    ''' <param name="msg">出力したいメッセージ文字列</param>
    ''' <remarks></remarks>
    Public Shared Sub Write(ByVal msg As String)
        'ログ書き込み中、例外を発生させない
        Try
            Dim footprints As New List(Of String)
            If WriteFootprints = True Then
                Dim i = 1
                ' Frame 1 skips Write itself. The walk stops when GetMethod returns Nothing past
                ' the deepest frame, and reversing the list puts the outermost method first, e.g.
                ' Main:Run:Save.
                Dim sf As New StackFrame(i)
                Dim cm = sf.GetMethod()
                While cm IsNot Nothing
                    footprints.Add(cm.Name)
                    i += 1
                    sf = New StackFrame(i)
                    cm = sf.GetMethod()
                End While
                footprints.Reverse()
            End If
            ' Removing CR before turning LF into a tab makes each CR+LF pair a single tab. With
            ' footprints off, the line reads the time, "::", then the message.
            msg = msg.Replace(vbCr, "").Replace(vbLf, vbTab)
            Dim str As String = Now.ToString("yyyy/MM/dd HH:mm:ss") & ":" & String.Join(":", footprints.ToArray()) & ":" & msg

            Using sw As New StreamWriter(FileName, True, Encoding)
                sw.WriteLine(str)
            End Using
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' ログ書き込み - 例外
    ''' </summary>
    ''' <param name="ex">出力したい例外</param>
    ''' <remarks></remarks>
    Public Shared Sub Write(ByVal ex As Exception)
        'ログ書き込み中、例外を発生させない
        Try
            Dim footprints As New List(Of String)
            If WriteFootprints = True Then
                Dim i = 1
                Dim sf As New StackFrame(i)
                Dim cm = sf.GetMethod()
                While cm IsNot Nothing
                    footprints.Add(cm.Name)
                    i += 1
                    sf = New StackFrame(i)
                    cm = sf.GetMethod()
                End While
                footprints.Reverse()
            End If

            Dim msg As String = ex.Message
            ' If() covers an exception that was never thrown, whose StackTrace is Nothing. The
            ' trace is appended to the message with no separator, and only the trace has its line
            ' breaks folded.
            msg += If(ex.StackTrace, "").Replace(vbCr, "").Replace(vbLf, vbTab)
            Dim str As String = Now.ToString("yyyy/MM/dd HH:mm:ss") & ":" & String.Join(":", footprints.ToArray()) & ":" & msg

            Using sw As New StreamWriter(FileName, True, Encoding)
                sw.WriteLine(str)
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' ログファイル削除
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Sub Delete()
        Try
            File.Delete(FileName)
        Catch
        End Try
    End Sub

End Class
End Namespace
