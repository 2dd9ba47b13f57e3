Imports Fensavex.IO
Imports Fensavex.Utility

' The IO and Utility jobs, each on files in a temporary folder of its own.
Public Class IOTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own new folder under the
    ''' temp path.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    Private ReadOnly sjis As Text.Encoding = Text.Encoding.GetEncoding("Shift-JIS")

    <Fact>
    Public Sub IniStreamLoadsShiftJisFile()
        Dim name = Path.Combine(dir, "a.ini")
        ' The key before any section, the line starting with a semicolon after a space, and the
        ' split at the first equals sign are the cases the asserts below check.
        File.WriteAllText(name, "top=dropped" & vbCrLf & "[S]" & vbCrLf & " ;k=comment" & vbCrLf & "k=a=b" & vbCrLf &
                          "name=設定" & vbCrLf & "n=12" & vbCrLf & "d=1.5" & vbCrLf & "b=TRUE" & vbCrLf & "one=1" & vbCrLf & "x=abc", sjis)
        Dim ini As New IniStream(name)
        Assert.Equal("a=b", ini.GetValueToString("S", "k"))
        Assert.Equal("設定", ini.GetValueToString("S", "name"))
        ' top came before [S], so it is not in S and the default comes back; a missing section
        ' does the same.
        Assert.Equal("def", ini.GetValueToString("S", "top", "def"))
        Assert.Equal("def", ini.GetValueToString("T", "k", "def"))
        Assert.Equal(12, ini.GetValueToInteger("S", "n"))
        ' 1.5 is no integer, so the integer getter falls back to 7, while the decimal getter reads
        ' it as 1.5.
        Assert.Equal(7, ini.GetValueToInteger("S", "d", 7))
        Assert.Equal(7, ini.GetValueToInteger("S", "x", 7))
        Assert.Equal(1.5D, ini.GetValueToDecimal("S", "d"))
        Assert.Equal(2D, ini.GetValueToDecimal("S", "x", 2D))
        Assert.True(ini.GetValueToBoolean("S", "b"))
        Assert.True(ini.GetValueToBoolean("S", "one"))
        ' TRUE and 1 give True, 12 gives False rather than the default, and abc or a missing key
        ' gives the default.
        Assert.False(ini.GetValueToBoolean("S", "n", True))
        Assert.True(ini.GetValueToBoolean("S", "x", True))
        Assert.True(ini.GetValueToBoolean("S", "missing", True))
    End Sub

    <Fact>
    Public Sub IniStreamLoadFailsWithoutFile()
        Assert.Throws(Of LoadIniException)(Function() New IniStream("  "))
        Assert.Throws(Of LoadIniException)(Function() New IniStream(Path.Combine(dir, "none.ini")))
    End Sub

    <Fact>
    Public Sub IniStreamSavesAndReadsBack()
        Dim name = Path.Combine(dir, "b.ini")
        Dim ini As New IniStream()
        ini.Add("日本", "名前", "値です")
        ini.Add("S", "n", "3")
        ' A second Add of the same key leaves the later value, 4, in the saved file.
        ini.Add("S", "n", "4")
        ini.Save(name)
        Dim back As New IniStream(name)
        Assert.Equal("値です", back.GetValueToString("日本", "名前"))
        Assert.Equal(4, back.GetValueToInteger("S", "n"))
        back.Clear()
        ' After Clear a missing key with no default reads as an empty string, and Save with no
        ' file name throws LoadIniException.
        Assert.Equal("", back.GetValueToString("S", "n"))
        Assert.Throws(Of LoadIniException)(Sub() back.Save())
    End Sub

    <Fact>
    Public Sub LogWritesLinesWithFootprintsAndDeletes()
        Log.FileName = Path.Combine(dir, "test.log")
        ' The line break in the message becomes a tab, so each Write stays one line, and the line
        ' holds the calling method's name between colons; an exception is written by its message.
        Log.Write("first" & vbCrLf & "message")
        Try
            Throw New InvalidOperationException("broken")
        Catch ex As Exception
            Log.Write(ex)
        End Try
        Dim lines = File.ReadAllLines(Log.FileName)
        Assert.Equal(2, lines.Length)
        Assert.Contains(":LogWritesLinesWithFootprintsAndDeletes:first" & vbTab & "message", lines(0))
        Assert.Contains(":LogWritesLinesWithFootprintsAndDeletes:broken", lines(1))
        Log.Delete()
        Assert.False(File.Exists(Log.FileName))
    End Sub

    <Fact>
    Public Sub ErrorReportWritesOnlyWhileFlgIsTrue()
        ErrorReport.FileName = Path.Combine(dir, "error.txt")
        ErrorReport.Version = "1.2"
        ErrorReport.Write("off")
        Assert.False(File.Exists(ErrorReport.FileName))
        ' Flg is shared, so it is reset in Finally to keep later tests from writing reports.
        ErrorReport.Flg = True
        Try
            ErrorReport.Write("on" & vbCrLf & "two")
        Finally
            ErrorReport.Flg = False
        End Try
        Dim lines = File.ReadAllLines(ErrorReport.FileName)
        Assert.Single(lines)
        ' The single line ends with the version, a space and the message with its break turned
        ' into a tab.
        Assert.EndsWith(" 1.2 on" & vbTab & "two", lines(0))
    End Sub

    <Fact>
    Public Sub WindowStateKeepsPositionAndSizePerWindow()
        Dim name = Path.Combine(dir, "window.ini")
        File.WriteAllText(name, "")
        Dim main As New WindowState(name, "Main")
        main.Save(10, 20, 300, 400)
        Dim other As New WindowState(name, "Other")
        other.SavePosition(1, 2)
        other.SaveSize(3, 4)
        Dim again As New WindowState(name, "Main")
        Assert.Equal(New Drawing.Point(10, 20), again.WindowPosition)
        Assert.Equal(New Drawing.Point(300, 400), again.WindowSize)
        Assert.Equal(New Drawing.Point(3, 4), New WindowState(name, "Other").WindowSize)
        ' A window with nothing saved returns the position and size passed in as defaults.
        Dim none As New WindowState(name, "None")
        Assert.Equal(New Drawing.Point(5, 6), none.WindowPosition(5, 6))
        Assert.Equal(New Drawing.Point(7, 8), none.WindowSize(7, 8))
    End Sub
End Class
