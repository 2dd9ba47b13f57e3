' A short example of the library: connection settings from an INI file, a small table through
' SQLAssist, and a line in the log. Run it with example/run, which starts the SQL Server stand-in.
Module Example
    Sub Main()
        Const settings As String = "example.ini"
        ' Defaults are written only when the file is missing, so an edited example.ini is kept on
        ' later runs.
        If Not File.Exists(settings) Then
            Dim defaults As New IniStream()
            defaults.Add("DB", "Server", "127.0.0.1,14330")
            defaults.Add("DB", "Catalog", "example")
            defaults.Add("DB", "User", "sa")
            defaults.Add("DB", "Password", "pw")
            defaults.Save(settings)
        End If
        Dim ini As New IniStream(settings)
        ' SetConnectionString is shared, so the parameterless SQLAssist below connects with these
        ' four values.
        SQLAssist.SetConnectionString(ini.GetValueToString("DB", "Server"), ini.GetValueToString("DB", "Catalog"),
                                      ini.GetValueToString("DB", "User"), ini.GetValueToString("DB", "Password"))
        Using db As New SQLAssist()
            ' Dropping the table first lets every run start again from the same three rows.
            db.ExecuteNonQuery("DROP TABLE IF EXISTS fruit; CREATE TABLE fruit (id int, name nvarchar(20), price int)")
            db.InsertData("fruit", New Dictionary(Of String, Object) From {{"id", 1}, {"name", "apple"}, {"price", 120}})
            db.InsertData("fruit", New Dictionary(Of String, Object) From {{"id", 2}, {"name", "banana"}, {"price", 80}})
            db.InsertData("fruit", New Dictionary(Of String, Object) From {{"id", 3}, {"name", "cherry"}, {"price", 300}})
            db.UpdateData("fruit", New Dictionary(Of String, Object) From {{"price", 100}}, "id = 1")
            db.ExecuteReader("SELECT id, name, price FROM fruit ORDER BY id")
            While db.Read()
                Console.WriteLine("{0} {1} {2}", db("id"), db("name"), db("price"))
            End While
            ' With an empty condition and price DESC, DLookup returns the name of the dearest row:
            ' cherry at 300, ahead of apple, whose price the update lowered from 120 to 100.
            Console.WriteLine("Dearest: " & CStr(db.DLookup("name", "fruit", "", "price DESC")))
        End Using
        Log.FileName = "example.log"
        Log.Write("example finished")
        Console.Write("Log: " & File.ReadAllText(Log.FileName))
    End Sub
End Module
