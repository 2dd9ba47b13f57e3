' Appends single-line error records to the file named by the shared FileName, each stamped with
' the current time and the shared Version text, but only while the shared Flg switch is on.
Imports System.IO
Namespace IO
''' <summary>
''' エラーレポート
''' </summary>
''' <remarks></remarks>
Public Class ErrorReport
    Private Shared _FileName As String = ""
    Public Shared Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property
    Private Shared _Version As String = ""
    Public Shared Property Version() As String
        Get
            Return _Version
        End Get
        Set(ByVal value As String)
            _Version = value
        End Set
    End Property
    Private Shared _Flg As Boolean = False
    Public Shared Property Flg() As Boolean
        Get
            Return _Flg
        End Get
        Set(ByVal value As Boolean)
            _Flg = value
        End Set
    End Property
    Public Shared Sub Write(ByVal msg As String)
        If _Flg = False Then
            Return
        End If
        ' Only CR+LF pairs become tabs, so a lone LF still splits the record. FileName must be set
        ' before Flg is enabled, because the file is opened here with no exception handling.
        Dim str As String = Now & " " & _Version & " " & Replace(msg, vbCrLf, vbTab)
        Using sw As New StreamWriter(_FileName, True, System.Text.Encoding.Default)
            sw.WriteLine(str)
        End Using
    End Sub

End Class
End Namespace
