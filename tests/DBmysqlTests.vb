Imports System.IO
Imports System.Text
Imports Mono.Data.Sqlite
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>003 syroraDBmysql, on a MariaDB database and folders of the test's own.</summary>
Public Class DBmysqlTests

    ''' <summary>
    ''' Serves as both the database name and the MySQL user name. xUnit builds a new instance for
    ''' each test, so each test gets its own database and folders.
    ''' </summary>
    Private ReadOnly db As String = "syrora_" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' The settings INI and planverw.mdb go in dir, one level above the exe's bin folder, and tmp
    ''' holds Adresse.mdb and the import log.
    ''' </summary>
    Private ReadOnly dir As String = NewFolder()
    Private ReadOnly exe As String = Path.Combine(dir, "bin", "syroraDBmysql.exe")
    ''' <summary>
    ''' Despite the .mdb ending, this is a SQLite file, read and written here through
    ''' Mono.Data.Sqlite.
    ''' </summary>
    Private ReadOnly mdb As String = Path.Combine(dir, "tmp", "Adresse.mdb")
    ''' <summary>
    ''' The user INI is named after the account running the test. Its Tmp entry points the exe at
    ''' the tmp folder, and the exe writes its progress into this file.
    ''' </summary>
    Private ReadOnly userIni As String = Path.Combine(dir, Environment.UserName & ".ini")
    ''' <summary>
    ''' Maps the exe's field keys to the kunden columns kdnr, firma and ort.
    ''' </summary>
    Private Const Fields As String = "FID=kdnr" & vbCrLf & "FFirma=firma" & vbCrLf & "FOrt=ort" & vbCrLf

    ''' <summary>
    ''' A MySQL table kunden of three rows (one name longer than Firma's 100, one NULL), and beside
    ''' the exe folder planverw.mdb, the user INI and tmp\Adresse.mdb with a row of another Bereich
    ''' and an old MySQL row.
    ''' </summary>
    Public Sub New()
        ' Feeds the statements to the mysql client as root on standard input. Closing the input
        ' lets the client end, and waiting for it ensures the database, user and table exist
        ' before the inserts.
        Using p As Process = Process.Start(New ProcessStartInfo("mysql", "-uroot") With {.UseShellExecute = False, .RedirectStandardInput = True})
            p.StandardInput.Write("CREATE DATABASE " & db & "; CREATE USER '" & db & "'@'localhost' IDENTIFIED BY 'pw'; GRANT ALL ON " & db & ".* TO '" & db & "'@'localhost'; CREATE TABLE " & db & ".kunden (kdnr INT, firma VARCHAR(200), ort VARCHAR(100));")
            p.StandardInput.Close()
            p.WaitForExit()
        End Using
        Using c As New MySqlConnection("server=127.0.0.1;database=" & db & ";userid=" & db & ";password=pw")
            c.Open()
            ' Row 2's name is 120 characters, more than the 100 expected to be kept, and its Ort
            ' is NULL, which comes back as an empty field.
            For Each r In {New Object() {1, "Alpha GmbH", "Berlin"}, New Object() {2, New String("B"c, 120), DBNull.Value}, New Object() {3, "Gamma", "Ulm"}}
                Dim cmd As New MySqlCommand("INSERT INTO kunden VALUES (@kdnr, @firma, @ort)", c)
                cmd.Parameters.AddWithValue("@kdnr", r(0))
                cmd.Parameters.AddWithValue("@firma", r(1))
                cmd.Parameters.AddWithValue("@ort", r(2))
                cmd.ExecuteNonQuery()
            Next
        End Using
        CopyBuild("003_syroraDBmysql", Path.Combine(dir, "bin"))
        File.WriteAllText(Path.Combine(dir, "planverw.mdb"), "")
        Directory.CreateDirectory(Path.GetDirectoryName(mdb))
        ' The query only fills Sql's required parameter. The setup builds Adresse from the stubs
        ' script, then adds an Outlook row that must survive and an old MySQL row that must be
        ' replaced.
        Sql("SELECT 1", File.ReadAllText(Path.Combine(Root(), "stubs", "Adresse.sql")) & "INSERT INTO Adresse (ID, Firma, Bereich) VALUES ('9', 'Keep', 'Outlook'), ('7', 'Old', 'MySQL');")
        Settings(Fields, "pw")
        ' TmpDate is today in yyyyMMdd form; an older date makes the exe ask for a refresh instead
        ' of importing.
        File.WriteAllText(userIni, "[Einstellungen]" & vbCrLf & "Tmp=" & Path.GetDirectoryName(mdb) & vbCrLf & "TmpDate=" & Date.Now.ToString("yyyyMMdd") & vbCrLf)
    End Sub

    ''' <summary>
    ''' Rewrites PlanVerw.ini whole, so a test can change the field map or password between runs.
    ''' </summary>
    Private Sub Settings(fields As String, password As String)
        File.WriteAllText(Path.Combine(dir, "PlanVerw.ini"), "[MySQL]" & vbCrLf & "APfad=127.0.0.1" & vbCrLf & "ADB=" & db & vbCrLf & "AUser=" & db & vbCrLf & "APWD=" & password & vbCrLf & "ATabelle=kunden" & vbCrLf & fields)
    End Sub

    ''' <summary>Runs setup (if any) on Adresse.mdb, then query; the rows as "ID|Firma|Ort|Bereich", by ID.</summary>
    Private Function Sql(query As String, Optional setup As String = Nothing) As String()
        Dim rows As New List(Of String)
        Using c As New SqliteConnection("Data Source=" & mdb)
            c.Open()
            If setup IsNot Nothing Then Call New SqliteCommand(setup, c).ExecuteNonQuery()
            Using r = New SqliteCommand(query, c).ExecuteReader()
                While r.Read()
                    ' Every column is turned into text, and DBNull gives an empty string, as in
                    ' "2|BBB...||MySQL".
                    rows.Add(String.Join("|", Enumerable.Range(0, r.FieldCount).Select(Function(i) r(i).ToString())))
                End While
            End Using
        End Using
        Return rows.ToArray()
    End Function

    Private Function Adressen() As String()
        Return Sql("SELECT ID, Firma, Ort, Bereich FROM Adresse ORDER BY ID")
    End Function

    Private Function Progress() As String
        ' The exe's progress entries are read back as UTF-16.
        Return File.ReadAllText(userIni, Encoding.Unicode)
    End Function

    <Fact>
    Public Sub ReplacesTheMySQLRowsCutToTheColumnsAndLogs()
        ' Two runs: the second must replace the MySQL rows rather than add to them, so each kdnr
        ' still appears once.
        Start(exe, "")
        Start(exe, "")
        ' Firma is cut to 100 characters, the NULL Ort is empty, old row 7 is gone and Outlook row
        ' 9 stays.
        Assert.Equal({"1|Alpha GmbH|Berlin|MySQL", "2|" & New String("B"c, 100) & "||MySQL", "3|Gamma|Ulm|MySQL", "9|Keep||Outlook"}, Adressen())
        Assert.Contains("AdressenEinlesen=MySQL einlesen (3/3)", Progress())
        Dim log As String = File.ReadAllText(Path.Combine(dir, "tmp", "DBimport.txt"))
        ' The password is logged as eight asterisks after a padded key, and "pw" must not end any
        ' log line.
        Assert.Contains("  DBPWD" & Space(43) & "********" & vbCrLf, log)
        Assert.DoesNotContain("pw" & vbCrLf, log)
        Assert.Contains("   DBFeld: FFirma" & Space(33) & "firma", log)
        Assert.Contains("  Einlesen Start:", log)
        ' The end line holds a time and, in brackets, the number of rows read.
        Assert.Matches("Einlesen Ende: +[0-9:]+ \(3\)", log)
    End Sub

    <Fact>
    Public Sub OldTmpDateOrMissingDatabaseAsksForRefresh()
        Dim before As String() = Adressen()
        File.WriteAllText(userIni, File.ReadAllText(userIni).Replace(Date.Now.ToString("yyyyMMdd"), "20200101"))
        ' Start counts the message boxes shown, so exactly one must appear, and Adresse must stay
        ' as it was.
        Assert.Equal(1, Start(exe, ""))
        Assert.Contains("AdressenEinlesen=refresh", Progress())
        Assert.Equal(before, Adressen())

        File.WriteAllText(userIni, "[Einstellungen]" & vbCrLf & "Tmp=" & Path.GetDirectoryName(mdb) & vbCrLf & "TmpDate=" & Date.Now.ToString("yyyyMMdd") & vbCrLf)
        ' With TmpDate current but Adresse.mdb moved away, the exe must still ask for a refresh.
        File.Move(mdb, mdb & ".away")
        Assert.Equal(1, Start(exe, ""))
        Assert.Contains("AdressenEinlesen=refresh", Progress())
    End Sub

    <Fact>
    Public Sub NoFieldMappedChangesNothingAndAFailingConnectionIsLogged()
        Dim before As String() = Adressen()
        ' With no field mapped, Adresse must stay untouched.
        Settings("", "pw")
        Start(exe, "")
        Assert.Equal(before, Adressen())

        ' A wrong password makes the connection fail; Adresse stays unchanged and the error header
        ' goes into DBimport.txt.
        Settings(Fields, "wrong")
        Start(exe, "")
        Assert.Equal(before, Adressen())
        Assert.Contains("  ERROR NR, Description", File.ReadAllText(Path.Combine(dir, "tmp", "DBimport.txt")))
    End Sub

End Class
