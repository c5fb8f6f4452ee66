Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>002 syroraAllplanIDs.</summary>
Public Class AllplanIDsTests

    ''' <summary>
    ''' The text the local server hands out. Its [Version] Date is what the tests compare local
    ''' files against: a target dated before it is replaced, and one dated on or after it is kept.
    ''' </summary>
    Private Const Online As String = "[Version]" & vbCrLf & "Date=2026-12-01" & vbCrLf & "[Sample]" & vbCrLf & "1=served" & vbCrLf

    ''' <summary>Copies the build into a new folder, points the download address at url and returns the exe.</summary>
    Private Function Setup(url As String, Optional besideExe As String = Nothing) As String
        ' Each call gets a folder of its own, so no two tests share an exe, its config or its log.
        Dim bin As String = Path.Combine(NewFolder(), "bin")
        CopyBuild("002_syroraAllplanIDs", bin)
        Dim exe As String = Path.Combine(bin, "syroraAllplanIDs.exe")
        ' Makes the exe download from the test's own listener in place of the address in the
        ' copied config. The Replace only has effect if that exact address is in the config.
        File.WriteAllText(exe & ".config", File.ReadAllText(exe & ".config").Replace("https://www.cad-tools.example/menu/sonder/allplan.ids", url))
        ' Puts an empty file named after the exe, with the given ending, beside it. The tests use
        ' ".txt" to get a log they can read and ".debug" to send the download to the TMPDIR
        ' folder.
        If besideExe IsNot Nothing Then File.WriteAllText(Path.Combine(bin, "syroraAllplanIDs" & besideExe), "")
        Return exe
    End Function

    ''' <summary>
    ''' Returns a path to allplan.ids in a new folder. With text Nothing the folder exists but the
    ''' file does not; otherwise the file is written as UTF-16 with a byte order mark.
    ''' </summary>
    Private Function Target(text As String) As String
        Dim f As String = Path.Combine(NewFolder(), "allplan.ids")
        If text IsNot Nothing Then File.WriteAllText(f, text, Encoding.Unicode)
        Return f
    End Function

    ''' <summary>
    ''' The log sits beside the exe, with .txt in place of .exe, and is read as UTF-16.
    ''' </summary>
    Private Function Log(exe As String) As String
        Return File.ReadAllText(exe.Replace(".exe", ".txt"), Encoding.Unicode)
    End Function

    <Fact>
    Public Sub MissingAndOlderTargetsGetTheDownloadAsUtf16()
        ' Serve sets url through its ByRef parameter when the listener starts.
        Dim url As String = Nothing
        Using Serve(Online, url)
            Dim exe As String = Setup(url)
            Dim missing As String = Target(Nothing)
            Dim older As String = Target("[Version]" & vbCrLf & "Date=2025-01-31" & vbCrLf)
            ' One target is in double quotes and the other in single quotes, and both must end up
            ' with the download.
            Start(exe, """" & missing & """ '" & older & "'")
            For Each f In {missing, older}
                Dim b As Byte() = File.ReadAllBytes(f)
                ' FF FE is the UTF-16 little-endian byte order mark, so the download, served as
                ' UTF-8, must be stored as UTF-16.
                Assert.Equal({&HFF, &HFE}, b.Take(2).ToArray())
                Assert.Equal(Online, File.ReadAllText(f, Encoding.Unicode))
            Next
        End Using
        ' The served Version section has a repeated key and spaces around the Date's '='. The
        ' older local file must still be replaced by it word for word.
        Dim spaced As String = "[Version]" & vbCrLf & "x=1" & vbCrLf & "x=2" & vbCrLf & "Date = 2026-12-01" & vbCrLf
        Using Serve(spaced, url)
            Dim older As String = Target("[Version]" & vbCrLf & "Date=2025-01-31" & vbCrLf)
            Start(Setup(url), older)
            Assert.Equal(spaced, File.ReadAllText(older, Encoding.Unicode))
        End Using
    End Sub

    <Fact>
    Public Sub SameOrNewerDateIsKeptAndMissingFolderSkipped()
        Dim url As String = Nothing
        Using Serve(Online, url)
            ' The ".txt" beside the exe turns on the log that this test reads.
            Dim exe As String = Setup(url, ".txt")
            Dim same As String = Target("[Version]" & vbCrLf & "Date=2026-12-01" & vbCrLf & "x=same" & vbCrLf)
            Dim newer As String = Target("[Version]" & vbCrLf & "Date=2027-02-01" & vbCrLf & "x=newer" & vbCrLf)
            ' The folder "gone" is never made, so this target's directory does not exist.
            Dim noFolder As String = Path.Combine(NewFolder(), "gone", "allplan.ids")
            Start(exe, same & " " & newer & " " & noFolder)
            Assert.Contains("x=same", File.ReadAllText(same, Encoding.Unicode))
            Assert.Contains("x=newer", File.ReadAllText(newer, Encoding.Unicode))
            ' The exe must not create a missing target folder; it only logs it.
            Assert.False(Directory.Exists(Path.GetDirectoryName(noFolder)))
            Dim text As String = Log(exe)
            Assert.Contains("Date LOCAL: 2027-02-01" & vbNewLine & "Date LOCAL >= Date ONLINE", text)
            Assert.Contains("No Directrory: " & Path.GetDirectoryName(noFolder), text)
        End Using
    End Sub

    <Fact>
    Public Sub NoArgumentOrNothingServedTouchesNoFile()
        Dim url As String = Nothing
        Using Serve(Online, url)
            Dim exe As String = Setup(url, ".txt")
            ' With an empty argument list the exe logs an error.
            Start(exe, "")
            Assert.Contains("Error: No args!", Log(exe))
        End Using
        ' Serving Nothing answers 404, so the exe gets no data and must not create the missing
        ' target.
        Using Serve(Nothing, url)
            Dim exe As String = Setup(url, ".txt")
            Dim missing As String = Target(Nothing)
            Start(exe, missing)
            Assert.False(File.Exists(missing))
            Assert.Contains("Error: No Data", Log(exe))
        End Using
    End Sub

    <Fact>
    Public Sub DebugFileTargetsTheTempFolderAndLogIsOffWithoutTxt()
        Dim url As String = Nothing
        Using Serve(Online, url)
            ' Only ".debug" is placed beside the exe, so no .txt log is expected.
            Dim exe As String = Setup(url, ".debug")
            Dim tmp As String = NewFolder()
            Directory.CreateDirectory(Path.Combine(tmp, "Debug"))
            ' The download is expected in TMPDIR and in its Debug subfolder, which the test makes
            ' first. No check is made on the path given as the argument.
            Start(exe, "ignored/allplan.ids", New Dictionary(Of String, String) From {{"TMPDIR", tmp}})
            Assert.Equal(Online, File.ReadAllText(Path.Combine(tmp, "allplan.ids"), Encoding.Unicode))
            Assert.Equal(Online, File.ReadAllText(Path.Combine(tmp, "Debug", "allplan.ids"), Encoding.Unicode))
            Assert.False(File.Exists(exe.Replace(".exe", ".txt")))
        End Using
    End Sub

End Class
