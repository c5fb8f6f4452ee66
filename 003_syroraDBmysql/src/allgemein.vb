''' <summary>
''' Copies address records from a MySQL table into the Adresse table of a temporary Access database.
''' Main first checks for the program files one folder above the startup path, then checks that a
''' temporary folder was set up today and holds Adresse.mdb. If either check fails, it writes
''' "refresh" to the per-user INI and ends. Otherwise it reads the server settings and a field
''' mapping from PlanVerw.ini and reads the column sizes of Adresse. It then replaces all rows
''' tagged 'MySQL' with the fetched rows, logging each step to DBimport.txt and writing row progress
''' to the per-user INI.
''' </summary>
Module allgemein
    <STAThread>
    Sub Main()
        Dim sPFAD As String = ""
        ' Created with an empty path; writes only reach the per-user INI once Pfad is set a few
        ' lines below.
        Dim oINI As New INIunicode("")
        Dim sIniAdr As String = ""
        Dim sIniPl As String = ""
        Dim sIniTmp As String = ""
        Dim sWriteTxt As String = ""

        Try
            ' Configuration and databases live in the parent of the startup folder, not next to
            ' the executable.
            sPFAD = IO.Directory.GetParent(Application.StartupPath).FullName
            ' Without planverw.mdb in that folder the process ends at once, with no message and no
            ' log entry.
            If IO.File.Exists(sPFAD & "\" & "planverw.mdb") = False Then End
            'Pfad einstellen
            oINI.Pfad = sPFAD & "\" & System.Environment.UserName & ".ini"

            ' Same per-user INI that oINI writes to; the direct reads below use this path string.
            sIniAdr = sPFAD & "\" & System.Environment.UserName & ".ini"
            sIniPl = sPFAD & "\" & "PlanVerw.ini"
            '~~~> Tmp-Verzeichnis prüfen
            sIniTmp = INIunicodeDirect.DirectRead(sIniAdr, "Einstellungen", "Tmp", "", 1024)
            ' The temp folder counts as valid only if it exists and its TmpDate entry equals
            ' today's date as yyyyMMdd, so a folder set up on an earlier day triggers a refresh.
            If IO.Directory.Exists(sIniTmp) = False Or INIunicodeDirect.DirectRead(sIniAdr, "Einstellungen", "TmpDate", "", 1024) <> DateTime.Now.ToString("yyyyMMdd") Then
                oINI.WertSchreiben("Einstellungen", "AdressenEinlesen", "refresh")
                MsgBox("Temporärer Pfad ist nicht definiert!" & vbCr & vbCr & "Einlesen von Adressen wird beendet!", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, My.Application.Info.Description)
                End
            End If
            ' Both exits write "refresh" to AdressenEinlesen before ending, so the caller can see
            ' that the import did not run.
            If IO.File.Exists(sIniTmp & "\" & "Adresse.mdb") = False Then
                oINI.WertSchreiben("Einstellungen", "AdressenEinlesen", "refresh")
                MsgBox("Datenbank nicht vorhanden!" & vbCr & vbCr & sIniTmp & "\" & "Adresse.mdb", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, My.Application.Info.Description)
                End
            End If

            'Datei für Messages
            sWriteTxt = sIniTmp & "\" & "DBimport.txt"

        Catch ex As Exception
        End Try


        '-----------------------MySQL verbinden-----------------------
        Dim MysqlNeu As MySql.Data.MySqlClient.MySqlConnection = Nothing
        Dim oleConAccess As New OleDb.OleDbConnection
        Dim oleCmd As New OleDb.OleDbCommand

        ' This block still runs if the setup block above threw; sIniTmp and sWriteTxt then keep
        ' whatever value they had reached, possibly empty.
        Try
            Dim sDBPfad As String = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "APfad", "", 1024))
            ' Log lines pad the label so that every value starts at the same column: two spaces
            ' plus a 48-wide label field here, matching the field and timing lines below.
            _WriteRead.txt_WriteAll(sWriteTxt, "  DBPfad" & Space(48 - Len("DBPfad")) & sDBPfad & vbCrLf, True, False)
            Dim sDBName As String = INIunicodeDirect.DirectRead(sIniPl, "MySQL", "ADB", "", 1024)
            _WriteRead.txt_WriteAll(sWriteTxt, "  DBName" & Space(48 - Len("DBName")) & sDBName & vbCrLf, True, False)
            Dim sDBUsr As String = INIunicodeDirect.DirectRead(sIniPl, "MySQL", "AUser", "", 1024)
            _WriteRead.txt_WriteAll(sWriteTxt, "  DBUSR" & Space(48 - Len("DBUSR")) & sDBUsr & vbCrLf, True, False)
            Dim sDBPwd As String = INIunicodeDirect.DirectRead(sIniPl, "MySQL", "APWD", "", 1024)
            ' The password goes into the connection string but only asterisks reach the log.
            _WriteRead.txt_WriteAll(sWriteTxt, "  DBPWD" & Space(48 - Len("DBPWD")) & "********" & vbCrLf, True, False)
            Dim sDBTabelle As String = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "ATabelle", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "  DBTabelle" & Space(48 - Len("DBTabelle")) & sDBTabelle & vbCrLf, True, False)

            oleConAccess = New OleDb.OleDbConnection
            With oleConAccess
                ' Jet 4.0 provider, so the Access file must be in the older .mdb format.
                .ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & sIniTmp & "\Adresse.mdb"
                .Open()
            End With

            MysqlNeu = New MySql.Data.MySqlClient.MySqlConnection
            With MysqlNeu
                .ConnectionString = "server=" & sDBPfad & ";" &
                                    "database=" & sDBName & ";" &
                                    "userid=" & sDBUsr & ";" &
                                    "password=" & sDBPwd

                .Open()
            End With

            'Felder zusammenstellen
            Dim sListField As String = ""
            ' Holds the Access column names, built in step with sListField so that each index
            ' pairs a MySQL column with its target column.
            Dim sListFieldMA As String = ""
            Dim sDBFeld As String
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FID", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FID" & Space(39 - Len("FID")) & sDBFeld & vbCrLf, True, False)
            ' A blank INI entry drops that field from both lists, so unmapped fields are neither
            ' selected nor inserted.
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "ID"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FFirma", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FFirma" & Space(39 - Len("FFirma")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Firma"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FAnrede", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FAnrede" & Space(39 - Len("FAnrede")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Anrede"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FVorname", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FVorname" & Space(39 - Len("FVorname")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "VName"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FNachname", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FNachname" & Space(39 - Len("FNachname")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Name"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FStrasse", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FStrasse" & Space(39 - Len("FStrasse")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Strasse"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FLand", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FLand" & Space(39 - Len("FLand")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Land"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FPlz", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FPlz" & Space(39 - Len("FPlz")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Plz"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FOrt", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FOrt" & Space(39 - Len("FOrt")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Ort"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FTelefon", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FTelefon" & Space(39 - Len("FTelefon")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Tel"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FTelefax", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FTelefax" & Space(39 - Len("FTelefax")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Fax"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FMobil", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FMobil" & Space(39 - Len("FMobil")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Mobil"
            End If
            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FEmail", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FEmail" & Space(39 - Len("FEmail")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Email"
            End If

            sDBFeld = Trim(INIunicodeDirect.DirectRead(sIniPl, "MySQL", "FInternet", "", 1024))
            _WriteRead.txt_WriteAll(sWriteTxt, "   DBFeld: FInternet" & Space(39 - Len("FInternet")) & sDBFeld & vbCrLf, True, False)
            If sDBFeld <> "" Then
                sListField = sListField & "," & sDBFeld
                sListFieldMA = sListFieldMA & "," & "Internet"
            End If

            ' Each list starts with a comma, so a length under 3 means no usable field was
            ' configured. Exit Sub still passes through Finally, so both open connections get
            ' closed.
            If Len(Trim(sListField)) < 3 Then Exit Sub

            ' Removes the leading comma, e.g. ",nr,name" becomes "nr,name".
            sListField = Right(sListField, Len(sListField) - 1)
            sListFieldMA = Right(sListFieldMA, Len(sListFieldMA) - 1)

            Dim arrDBFeld() As String = Split(sListField, ",")
            Dim arrDAFeld() As String = Split(sListFieldMA, ",")
            Dim arrDAFeldLen() As Integer
            ' One size per Access target column, same index as arrDAFeld; sizes stay 0 until found
            ' in the schema.
            ReDim arrDAFeldLen(UBound(arrDAFeld))

            With oleCmd
                .Connection = oleConAccess
                .CommandType = CommandType.Text
                .CommandText = "Select * from Adresse"
                Dim OleDr As OleDb.OleDbDataReader = .ExecuteReader

                Dim dtSchema As Data.DataTable
                ' The reader's schema table gives one row per Adresse column, with its name and
                ' ColumnSize.
                dtSchema = OleDr.GetSchemaTable()
                '<~~~~~~~~~~~~~~~~Tabellenspaltentyp~~~~~~~~~~~~~~~~
                For Each row As Data.DataRow In dtSchema.Rows
                    For ixx As Integer = 0 To UBound(arrDAFeld)
                        If row("ColumnName").ToString = arrDAFeld(ixx) Then
                            ' A target name that does not appear in Adresse keeps size 0, so its
                            ' values are later cut to empty strings.
                            arrDAFeldLen(ixx) = row("ColumnSize")
                            Exit For
                        End If
                    Next
                Next
                '<~~~~~~~~~~~~~~~~Tabellenspaltentyp~~~~~~~~~~~~~~~~
                OleDr.Close()
            End With

            Dim mySQLcmd As New MySql.Data.MySqlClient.MySqlCommand
            Dim mySQLda As New MySql.Data.MySqlClient.MySqlDataAdapter
            Dim myDT As New Data.DataTable
            ' The MySQL columns come back in configured order, so arrDBFeld indexes line up with
            ' arrDAFeld.
            mySQLcmd = New MySql.Data.MySqlClient.MySqlCommand("Select " & sListField & " From " & sDBTabelle, MysqlNeu)
            mySQLda.SelectCommand = mySQLcmd
            mySQLda.Fill(myDT)

            oleCmd = New OleDb.OleDbCommand
            With oleCmd
                .Connection = oleConAccess
                .CommandType = CommandType.Text
                ' Only rows tagged Bereich = 'MySQL' are removed, so addresses from other sources
                ' stay. The insert below sets the same tag, so the next run replaces exactly these
                ' rows. It runs only after the MySQL select has succeeded.
                .CommandText = "DELETE FROM Adresse where Bereich = 'MySQL'"
                Dim oleDR As OleDb.OleDbDataReader = .ExecuteReader
                oleDR.Close()
            End With
            Dim datrows() As Data.DataRow
            ' Each column's null cells are set to empty strings before copying, so every later
            ' ToString gives text.
            For ix As Integer = 0 To myDT.Columns.Count - 1
                datrows = myDT.Select("[" & myDT.Columns(ix).ColumnName & "] is null")
                For Each datrow As Data.DataRow In datrows
                    datrow(myDT.Columns(ix).ColumnName) = ""
                Next
            Next


            Dim strACCinsert As String = "INSERT INTO Adresse ("
            Dim strACCvalue As String = ""
            ' For mapped fields ID and Firma this builds "INSERT INTO Adresse
            ' ([ID],[Firma],[Bereich]) VALUES (@ID,@Firma,@Bereich)". Brackets allow Access column
            ' names that are reserved words.
            For ixx As Integer = 0 To UBound(arrDAFeld)
                If ixx = 0 Then
                    strACCinsert = strACCinsert & "[" & arrDAFeld(ixx) & "]"
                    strACCvalue = "@" & arrDAFeld(ixx)
                Else
                    strACCinsert = strACCinsert & ",[" & arrDAFeld(ixx) & "]"
                    strACCvalue = strACCvalue & ",@" & arrDAFeld(ixx)
                End If
            Next
            strACCinsert = strACCinsert & ",[Bereich]) VALUES (" & strACCvalue & ",@Bereich)"

            Dim iCount As Integer = 0
            _WriteRead.txt_WriteAll(sWriteTxt, "  Einlesen Start:" & Space(47 - Len("Einlesen Start")) & DateTime.Now.ToString("HH:mm:ss") & vbCrLf, True, False)
            ' Each row gets its own command and parameter set, so parameters from a failed row do
            ' not carry over.
            For i As Integer = 0 To myDT.Rows.Count - 1
                Try
                    oleCmd = New OleDb.OleDbCommand
                    With oleCmd
                        .Connection = oleConAccess
                        .CommandType = CommandType.Text
                        .CommandText = strACCinsert

                        ' OleDb binds parameters by position, not by name, so they are added in
                        ' the same order as the column list, with @Bereich last.
                        For iii As Integer = 0 To UBound(arrDAFeld)
                            ' Each value is cut to the Access column size and then trimmed. With
                            ' size 10, "Mustergasse 12" becomes "Mustergass". A trailing space
                            ' left by the cut is also removed.
                            .Parameters.AddWithValue("@" & arrDAFeld(iii), Left(myDT.Rows(i).Item(arrDBFeld(iii)).ToString, arrDAFeldLen(iii)).Trim)
                        Next
                        .Parameters.AddWithValue("@Bereich", "MySQL")

                        .ExecuteNonQuery()
                    End With
                    oleCmd = Nothing

                    ' Progress such as "MySQL einlesen (3/120)" is written to the INI once per
                    ' successful row, so an outside process can follow the import.
                    oINI.WertSchreiben("Einstellungen", "AdressenEinlesen", "MySQL einlesen (" & i + 1 & "/" & myDT.Rows.Count & ")")
                    ' Only rows whose insert succeeded are counted; a row that throws is skipped
                    ' and the loop continues.
                    iCount = iCount + 1
                Catch ex As Exception
                End Try

            Next
            ' The count in brackets is successful inserts, which can be lower than the number of
            ' rows fetched from MySQL.
            _WriteRead.txt_WriteAll(sWriteTxt, "  Einlesen Ende:" & Space(47 - Len("Einlesen Ende")) & DateTime.Now.ToString("HH:mm:ss") & " (" & iCount & ")" & vbCrLf, True, False)

        Catch ex As Exception
            ' Any failure from connecting through the delete and insert setup lands here and ends
            ' the import. Err holds the number and text of the caught exception.
            _WriteRead.txt_WriteAll(sWriteTxt, "  ERROR NR, Description" & Space(48 - Len("ERROR NR, Description")) & Err.Number & ": " & Err.Description & vbCrLf, True, False)
        Finally
            ' Both connections are closed on every path out of the block, including the early Exit
            ' Sub and errors.
            If IsNothing(MysqlNeu) = False Then MysqlNeu.Close()
            If IsNothing(oleConAccess) = False Then oleConAccess.Close()
        End Try

    End Sub
End Module
