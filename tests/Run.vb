Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Xunit

' The exes' message boxes share one display, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the built exes as a user does (mono, MONO_IOMAP=all) on folders that a test makes.
''' </summary>
Module Run

    ''' <summary>The checkout: the first folder above the test assembly that holds syrora.sln.</summary>
    Function Root() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "syrora.sln"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    ''' <summary>A new empty folder of the test's own.</summary>
    Function NewFolder() As String
        Dim d As String = Path.Combine(Path.GetTempPath(), "syrora-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Copies a part's build output (exe, config, libkernel32.so, stand-ins) into dest.</summary>
    Sub CopyBuild(part As String, dest As String)
        Dim src As String = Path.Combine(Root(), part, "src", "bin", "Debug", "net48")
        Directory.CreateDirectory(dest)
        For Each f As String In Directory.GetFiles(src)
            File.Copy(f, Path.Combine(dest, Path.GetFileName(f)), True)
        Next
    End Sub

    ''' <summary>
    ''' Runs mono exe with the arguments until it ends. A message box on the Xvfb display is
    ''' answered with Return on its OK button; the result is how many boxes were shown.
    ''' </summary>
    Function Start(exe As String, args As String, Optional env As Dictionary(Of String, String) = Nothing) As Integer
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.UseShellExecute = False
        psi.WorkingDirectory = Path.GetDirectoryName(exe)
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        If env IsNot Nothing Then
            For Each kv In env
                psi.EnvironmentVariables(kv.Key) = kv.Value
            Next
        End If
        Dim answered As New HashSet(Of String)
        Using p As Process = Process.Start(psi)
            For i As Integer = 1 To 600
                If p.WaitForExit(200) Then Return answered.Count
                For Each box As String In Xdotool("search --name ^OK$").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    answered.Add(box)
                    Xdotool("key --window " & box & " Return")
                Next
            Next
            p.Kill()
            Throw New TimeoutException(exe & " did not end")
        End Using
    End Function

    Private Function Xdotool(args As String) As String
        Using x As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim found As String = x.StandardOutput.ReadToEnd()
            x.WaitForExit()
            Return found
        End Using
    End Function

    ''' <summary>Serves text at http://127.0.0.1:port/allplan.ids until disposed; Nothing answers 404.</summary>
    Function Serve(text As String, ByRef url As String) As HttpListener
        Dim port As Integer = New Random().Next(20000, 60000)
        Dim l As New HttpListener()
        url = "http://127.0.0.1:" & port & "/allplan.ids"
        l.Prefixes.Add("http://127.0.0.1:" & port & "/")
        l.Start()
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        Dim c As HttpListenerContext = l.GetContext()
                                        If text Is Nothing Then
                                            c.Response.StatusCode = 404
                                        Else
                                            Dim b As Byte() = Encoding.UTF8.GetBytes(text)
                                            c.Response.OutputStream.Write(b, 0, b.Length)
                                        End If
                                        c.Response.Close()
                                    Loop
                                Catch ex As Exception
                                End Try
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return l
    End Function

End Module
