Imports System.IO
Imports Xunit

''' <summary>004 syroraallSTART, on a registry folder of the test's own.</summary>
Public Class AllSTARTTests

    ''' <summary>
    ''' Only registry keys whose path contains this type library ID count as registrations.
    ''' </summary>
    Private Const TypeLib As String = "{cba093c2-998c-11d2-a4e4-0000d1106f9c}"

    ''' <summary>
    ''' Makes a registry folder (with the InstallRoot values unless values is Nothing) and the
    ''' stand-in Allplan folder with the given files, runs the exe and returns the registry folder.
    ''' </summary>
    Private Function StartWith(values As String, files As String(), ByRef dll As String, ByRef answered As Integer) As String
        Dim dir As String = NewFolder()
        ' Mono keeps its registry as folders with one values.xml per key. MONO_REGISTRY_PATH below
        ' points the exe at this folder.
        Dim reg As String = Path.Combine(dir, "registry")
        Dim prog As String = Path.Combine(dir, "Allplan")
        Directory.CreateDirectory(prog)
        For Each f In files
            File.Copy(Path.Combine(Root(), "stubs", "Allplan", f), Path.Combine(prog, f))
        Next
        ' The copied program needs the execute bit so that the exe can start it.
        Process.Start("chmod", "+x " & prog & "/Allplan.exe").WaitForExit()
        If values IsNot Nothing Then
            Dim key As String = Path.Combine(reg, "LocalMachine", "software", "nemetschek", "allplan", "2027.0", "installroot")
            Directory.CreateDirectory(key)
            ' {0} is dir, so ProgramDrive, ProgramPath and ProgramName together give
            ' dir/Allplan/Allplan.exe.
            File.WriteAllText(Path.Combine(key, "values.xml"), String.Format(values, dir))
        End If
        ' The expected registered path joins the DLL name with a backslash.
        dll = dir & "/Allplan\NemAll_AllplanComServer10.dll"
        CopyBuild("004_syroraallSTART", Path.Combine(dir, "bin"))
        ' answered is the exe's exit code: 0 after a start, 1 after a message.
        answered = Start(Path.Combine(dir, "bin", "syroraallSTART.exe"), "", New Dictionary(Of String, String) From {{"MONO_REGISTRY_PATH", reg}})
        Return reg
    End Function

    Private Const Values As String = "<values><value name=""ProgramDrive"" type=""string"">{0}</value><value name=""ProgramPath"" type=""string"">/Allplan</value><value name=""ProgramName"" type=""string"">Allplan.exe</value></values>"

    Private Function TypeLibKeys(reg As String) As String()
        ' When no values were given and nothing was registered, the folder may never have been
        ' created.
        If Not Directory.Exists(reg) Then Return {}
        Return Directory.GetFiles(reg, "values.xml", SearchOption.AllDirectories).Where(Function(f) f.Contains(TypeLib)).ToArray()
    End Function

    <Fact>
    Public Sub RegistersTheDllInTenPlacesAndStartsAllplan()
        Dim dll As String = Nothing, answered As Integer
        Dim reg As String = StartWith(Values, {"Allplan.exe", "NemAll_AllplanComServer10.dll"}, dll, answered)
        Dim keys As String() = TypeLibKeys(reg)
        Assert.Equal(10, keys.Length)
        ' Half of the ten keys lie under win32.
        Assert.Equal(5, keys.Count(Function(k) k.Contains("win32")))
        For Each k In keys
            Assert.Contains(">" & dll & "<", File.ReadAllText(k))
        Next
        Assert.Equal(0, answered)
        ' A file Allplan.started beside the program counts as proof that it was started.
        Assert.True(File.Exists(dll.Replace("\NemAll_AllplanComServer10.dll", "/Allplan.started").Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub MissingInfosProgramOrDllShowAMessageAndStartNothing()
        Dim dll As String = Nothing, answered As Integer
        ' No InstallRoot values, no program, no DLL: each case alone must stop the exe before it
        ' registers or starts anything.
        For Each c In {New With {.values = CStr(Nothing), .files = {"Allplan.exe", "NemAll_AllplanComServer10.dll"}},
                       New With {.values = Values, .files = {"NemAll_AllplanComServer10.dll"}},
                       New With {.values = Values, .files = {"Allplan.exe"}}}
            Dim reg As String = StartWith(c.values, c.files, dll, answered)
            Assert.Equal(1, answered)
            Assert.Empty(TypeLibKeys(reg))
            Assert.False(File.Exists(dll.Replace("\NemAll_AllplanComServer10.dll", "/Allplan.started")))
        Next
    End Sub

End Class
