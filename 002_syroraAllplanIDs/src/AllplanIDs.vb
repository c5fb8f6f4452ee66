' Keeps local copies of a downloaded INI-style file current. The text at the configured
' DownloadAddress is fetched once and its [Version] Date value is parsed. Each path given on the
' command line is then overwritten when its own Date is older, unreadable or absent.
' GetDateTimeFromString turns both Date values into comparable dates and returns the default Date
' when it cannot. Logging goes to a .txt file named after the executable, and most failures are
' swallowed or logged so one bad path does not stop the others.
Imports System.IO
Imports System.Text
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Module AllplanIDs

    <STAThread>
    Sub Main()

        Dim args() As String = Nothing
        Dim data As String = ""
        Dim ini_file_incl_date As New INIfromString
        Dim date_online As Date
        Dim log As String = ""
        Try
            ' Logging is opt-in: only when the .txt file already exists is it deleted and log set
            ' to its path, with a timestamp as the first line; otherwise log stays empty and every
            ' later log call is skipped.
            If File.Exists(Application.ExecutablePath.Replace(".exe", ".txt")) Then
                File.Delete(Application.ExecutablePath.Replace(".exe", ".txt"))
                log = Application.ExecutablePath.Replace(".exe", ".txt")
                _WriteRead.txt_WriteAll(log, Date.Now.ToString("yyyy.MM.dd HH:mm:ss") & vbNewLine, False, True)
            End If
        Catch ex As Exception

        End Try

        Try
            args = Environment.GetCommandLineArgs()
            If File.Exists(Application.ExecutablePath.Replace(".exe", ".debug")) Then
                ' A .debug file beside the executable replaces the real arguments with two fixed
                ' paths under the temp folder. Element 0 stands in for the program path, which the
                ' loops skip, and the quotes around the paths exercise the stripping done later.
                args = New String(2) {"xxx",
                                      "'" & Path.Combine(Path.GetTempPath & "allplan.ids") & "'",
                                      """" & Path.Combine(Path.GetTempPath & "Debug\allplan.ids") & """"}
            End If

            ' Element 0 is the executable path, so fewer than two entries means there are no
            ' target paths; End stops the process at once.
            If args.Length < 2 Then
                If log <> "" Then
                    _WriteRead.txt_WriteAll(log, "Error: No args!" & vbNewLine, True, True)
                End If

                End
            End If

            For i As Integer = 1 To args.Length - 1
                If log <> "" Then
                    _WriteRead.txt_WriteAll(log, Trim(args(i).Replace("""", "").Replace("'", "")) & vbNewLine, True, True)
                End If

            Next
        Catch ex As Exception
        End Try


        Try
            Using client As WebClient = New WebClient()
                ' Any download failure leaves data empty, which the next block treats as no data
                ' and ends the program.
                data = client.DownloadString(System.Configuration.ConfigurationManager.AppSettings("DownloadAddress"))
            End Using

        Catch ex As Exception
            If log <> "" Then
                _WriteRead.txt_WriteAll(log, "Error: DownloadString(https://www.cad-tools.example/menu/sonder/allplan.ids)" & vbNewLine, True, True)
            End If

        End Try


        Try
            If data.Trim = "" Then
                If log <> "" Then
                    _WriteRead.txt_WriteAll(log, "Error: No Data" & vbNewLine, True, True)
                End If

                End
            Else
                ' Only text starting with [Version] (any case) is parsed; other text ends the
                ' program, so no file gets it.
                If Left(data.Trim, "[Version]".Length).ToLower = "[Version]".ToLower Then
                    ini_file_incl_date.FillDictionary(data.Trim, _
                                                      True)
                Else
                    End
                End If
                ' A missing or malformed Date value gives the default date, so then only local
                ' files with no usable date get overwritten.
                date_online = GetDateTimeFromString(ini_file_incl_date.WertLesen("Version", "Date", "").Trim)
                If log <> "" Then
                    _WriteRead.txt_WriteAll(log, "Date ONLINE: " & date_online.ToString("yyyy-MM-dd") & vbNewLine, True, True)
                End If

            End If
        Catch ex As Exception
            If log <> "" Then
                _WriteRead.txt_WriteAll(log, "Error: FillDictionary" & vbNewLine, True, True)
            End If

        End Try


        For i = 1 To args.Length - 1
            ' Reset for each path, so a missing or unreadable file keeps the default date and
            ' counts as outdated.
            Dim date_local As New Date
            Dim ipath As String
            ' Both double and single quotes are removed so that quoted command-line paths resolve.
            ipath = Trim(args(i).Replace("""", "").Replace("'", ""))
            If log <> "" Then
                _WriteRead.txt_WriteAll(log, "_________________________________________________" & vbNewLine, True, True)
            End If

            If log <> "" Then
                _WriteRead.txt_WriteAll(log, ipath & vbNewLine, True, True)
            End If


            Try
                ' Only the directory has to exist; a missing file in it is created by the write
                ' below.
                If Directory.Exists(Path.GetDirectoryName(ipath)) Then
                    Try

                        If File.Exists(ipath) Then
                            Try
                                date_local = GetDateTimeFromString(INIunicodeDirect.DirectRead(ipath, "Version", "Date", "", 1024).Trim)
                                If log <> "" Then
                                    _WriteRead.txt_WriteAll(log, "Date LOCAL: " & date_local.ToString("yyyy-MM-dd") & vbNewLine, True, True)
                                End If

                            Catch ex As Exception
                                If log <> "" Then
                                    _WriteRead.txt_WriteAll(log, "Error: Date LOCAL" & vbNewLine, True, True)
                                End If


                            End Try

                        Else
                            If log <> "" Then
                                _WriteRead.txt_WriteAll(log, "No file" & vbNewLine, True, True)
                            End If

                        End If

                    Catch ex As Exception

                    End Try
                    Try
                        ' The file is replaced when its date is the default (no file, no key, or
                        ' unparseable) or strictly older than the online date; an equal or newer
                        ' date leaves it alone.
                        If date_local = GetDateTimeFromString("0001-01-01") OrElse date_local < date_online Then
                            ' False overwrites instead of appending, and Encoding.Unicode writes
                            ' UTF-16 with a byte-order mark; the full downloaded text is written
                            ' untrimmed.
                            Using sw As New StreamWriter(ipath, False, Encoding.Unicode)
                                sw.Write(data)
                                sw.Close()
                            End Using
                            If log <> "" Then
                                _WriteRead.txt_WriteAll(log, "File written" & vbNewLine, True, True)
                            End If

                        Else
                            If log <> "" Then
                                _WriteRead.txt_WriteAll(log, "Date LOCAL >= Date ONLINE" & vbNewLine, True, True)
                            End If

                        End If

                    Catch ex As Exception
                        If log <> "" Then
                            _WriteRead.txt_WriteAll(log, "Error: Date Compare" & vbNewLine, True, True)
                        End If

                    End Try
                Else
                    If log <> "" Then
                        _WriteRead.txt_WriteAll(log, "No Directrory: " & Path.GetDirectoryName(ipath) & vbNewLine, True, True)
                    End If

                End If
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Splits on hyphens and needs exactly three parts in year-month-day order. For example, "10-2"
    ''' has two parts and returns the default, while non-numeric or out-of-range parts such as
    ''' "a-b-c" throw during conversion and also fall back to the default.
    ''' </summary>
    Private Function GetDateTimeFromString(ByVal nString As String) As Date
        Dim standard_date As Date = New Date(1, 1, 1)
        Dim erg As Date = standard_date
        Try
            Dim Lines() As String
            Lines = Split(nString, "-", -1, CompareMethod.Text)
            If Lines.Length = 3 Then
                erg = New Date(Lines(0), Lines(1), Lines(2))
            End If

        Catch ex As Exception
            erg = standard_date
        End Try

        Return erg
    End Function

End Module
