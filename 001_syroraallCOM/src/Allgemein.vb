Option Strict Off
Option Explicit On
Module Allgemein
	''' <summary>
	''' AllplanPlanLesenV1 compares COMException.ErrorCode with this constant to detect that the
	''' layout has no more free values at the requested position, so the remaining Wert columns are
	''' filled with empty strings instead of ending the read.
	''' </summary>
	Const OLE_E_ENUM_NOMORE As Integer = &H80040002
	''' <summary>
	''' Program settings file planverw.ini in the PlanVerwaltung folder; it is created with an empty
	''' path and only becomes usable once Main sets Pfad.
	''' </summary>
	Dim iniPRG As New INIunicode("")
	Dim iniTMP As New INIunicode("")
	''' <summary>
	''' Folder that holds planverw.mdb; the AddOn translation files are looked up below it.
	''' </summary>
	Dim PVpfad As String = ""
	''' <summary>
	''' Target of SQLWrite for read results; statements are only appended, and nothing in this
	''' module deletes the file.
	''' </summary>
	Dim sqlDat As String = ""
	''' <summary>
	''' AVA import file; it is deleted and rebuilt before each AVAImport because SQLWrite only
	''' appends.
	''' </summary>
	Dim avaDat As String = ""
	Dim BasePfad As String = ""
	Dim TMPpfad As String = ""
	''' <summary>
	''' Scratch variable reused for every candidate path while Main probes locations; only a
	''' candidate that passes its existence check is copied into PVpfad or TMPpfad.
	''' </summary>
	Dim nTMPpfad As String = ""
	Dim iniDATEI As New INIunicode("")
    Dim Wartezeit As Integer = 199

#Region "allgemeine Helferlein"
    Sub Main()
        ' Any runtime error in Main moves on to the next statement, so a failed ini read leaves a
        ' value empty and falls through to the next fallback instead of aborting.
        On Error Resume Next
        BasePfad = AppDomain.CurrentDomain.BaseDirectory
        ' Paths are kept without a trailing separator so that "\file" can be appended, e.g.
        ' "C:\app\" becomes "C:\app".
        If Right(BasePfad, 1) = IO.Path.DirectorySeparatorChar Then BasePfad = Left(BasePfad, BasePfad.Length - 1)
        ' First choice for the program folder is the PRGpath key in allcom.def next to the
        ' executable; it counts only if planverw.mdb exists there.
        nTMPpfad = INIunicodeDirect.DirectRead(BasePfad & "\allcom.def", "setting", "PRGpath", "", 1024)
        If Right(nTMPpfad, 1) = "\" Then nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        If Not System.IO.File.Exists(nTMPpfad & "\planverw.mdb") Then
            ' Fallback is the parent of the executable folder, e.g. C:\pv\allcom gives C:\pv,
            ' again accepted only if planverw.mdb is found in it.
            nTMPpfad = System.IO.Directory.GetParent(BasePfad).FullName
            If Right(nTMPpfad, 1) = "\" Then nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        End If
        If Not System.IO.File.Exists(nTMPpfad & "\planverw.mdb") Then
            ' Without planverw.mdb in either place there is no program settings file, so the user
            ' is told and the process ends without writing any result.
            MsgBox("PlanVerwaltungs Pfad ist nicht definiert!" & vbCrLf & vbCrLf & "ALLcom-Schnittstelle wird beendet!", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "Hinweis")
            End
        Else
            PVpfad = nTMPpfad
        End If
        ' Program settings are read from planverw.ini in the same folder as planverw.mdb.
        iniPRG.Pfad = PVpfad & "\planverw.ini"
        ' Working-folder candidates are tried in a fixed order and the first hit wins: TMPpath
        ' from allcom.def (it only has to exist), the first command-line argument, the pv folder
        ' under the system temp path, and finally the executable folder.
        nTMPpfad = INIunicodeDirect.DirectRead(BasePfad & "\allcom.def", "setting", "TMPpath", "", 1024)
        If Right(nTMPpfad, 1) = "\" Then nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
        If System.IO.Directory.Exists(nTMPpfad) Then TMPpfad = nTMPpfad
        If TMPpfad = "" Then
            Dim seg() As String = Environment.GetCommandLineArgs()
            If UBound(seg) > 0 Then
                ' Quotes are removed from the argument so that a quoted path with spaces still
                ' matches; this candidate and the temp one are accepted only if allcom.ini already
                ' exists in them.
                nTMPpfad = Trim(Replace(seg(1), """", "", 1, -1, vbTextCompare))
                If Right(nTMPpfad, 1) = "\" Then nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
                If System.IO.Directory.Exists(nTMPpfad) Then
                    If System.IO.File.Exists(nTMPpfad & "\allcom.ini") Then TMPpfad = nTMPpfad
                End If
            End If
        End If
        If TMPpfad = "" Then
            nTMPpfad = System.IO.Path.GetTempPath()
            If Right(nTMPpfad, 1) = "\" Then nTMPpfad = Left(nTMPpfad, nTMPpfad.Length - 1)
            ' The temp candidate is the system temp folder with \pv appended, e.g. a temp path
            ' ending in \Temp\ gives ...\Temp\pv.
            nTMPpfad = nTMPpfad & "\pv"
            If System.IO.Directory.Exists(nTMPpfad) Then
                If System.IO.File.Exists(nTMPpfad & "\allcom.ini") Then TMPpfad = nTMPpfad
            End If
        End If
        If TMPpfad = "" Then
            ' Last resort: the executable folder is used only when a .pdb file with the assembly's
            ' name lies next to it.
            If System.IO.File.Exists(BasePfad & "\" & My.Application.Info.AssemblyName & ".pdb") Then TMPpfad = BasePfad
        End If
        If TMPpfad = "" Then
            ' Without a working folder there is no exchange file to report to, so the process ends
            ' after the message.
            MsgBox("Temporärer Pfad ist nicht definiert!" & vbCrLf & vbCrLf & "ALLcom-Schnittstelle wird beendet!", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground, "Hinweis")
            End
        End If
        sqlDat = TMPpfad & "\allcom.sql"
        avaDat = TMPpfad & "\allcom.xac"
        iniTMP.Pfad = TMPpfad & "\allcom.ini"
        ' Records the full path of this executable under [DEF] Path in the exchange file before
        ' the request is handled.
        iniTMP.WertSchreiben("DEF", "Path", System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim nToDo As String = LCase(iniTMP.WertLesen("allcom", "ToDo", "", 1024))
        Select Case nToDo
            ' Every branch turns the function's Boolean into the text true or false under [allcom]
            ' result; a function that catches an exception without setting its result returns the
            ' default False.
            Case LCase("AllplanBereit") : If allplanBereit() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
            Case LCase("AllplanSprache") : If AllplanSprache() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
            Case LCase("AllplanPlanLesen")
                ' PRJTyp 1 selects the V1 variant, which takes the free values from the layout
                ' itself; any other value, including a missing key, uses V0, which takes them from
                ' room attributes.
                If iniTMP.WertLesen("allcom", "PRJTyp", "", 1024) = "1" Then
                    If AllplanPlanLesenV1() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
                Else
                    If AllplanPlanLesenV0() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            Case LCase("AllplanPlanSpeichern")
                If iniTMP.WertLesen("allcom", "PRJTyp", "", 1024) = "1" Then
                    If AllplanPlanSpeichernV1() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
                Else
                    If AllplanPlanSpeichernV0() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
                End If
            Case LCase("AllplanIstPlanAktuell") : If AllplanIstPlanAktuell() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
            Case LCase("AllplanPlanWechsel") : If AllplanPlanWechsel() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
            Case LCase("AllplanPrjAufruf") : If AllplanPrjAufruf() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
            Case LCase("AllplanMakroSpeichern") : If AllplanMakroSpeichern() Then iniTMP.WertSchreiben("allcom", "result", "true") Else iniTMP.WertSchreiben("allcom", "result", "false")
            Case Else : iniTMP.WertSchreiben("allcom", "result", "false")
        End Select
        End
    End Sub
    ''' <summary>
    ''' Default mode doubles single quotes so the text fits inside a quoted SQL string, e.g. it's
    ''' becomes it''s. Extended mode instead swaps or drops characters: double quote to apostrophe,
    ''' square brackets to round ones, asterisk to x, and colon, question mark, both slashes, pipe
    ''' and angle brackets removed, e.g. A:B*[C]? becomes ABx(C); apostrophes are then left as they
    ''' are.
    ''' </summary>
    Function SonderZeichenErsetzen(ByVal nString As String, Optional Erweitert As Boolean = False) As String
        On Error Resume Next
        SonderZeichenErsetzen = nString
        If Erweitert Then
            If InStr(SonderZeichenErsetzen, """", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, """", "'", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "[", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "[", "(", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "]", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "]", ")", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, ":", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ":", "", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "*", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "*", "x", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "?", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "?", "", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "\", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "\", "", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "/", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "/", "", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "|", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "|", "", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, "<", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "<", "", 1, -1, vbTextCompare)
            If InStr(SonderZeichenErsetzen, ">", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, ">", "", 1, -1, vbTextCompare)
        Else
            If InStr(SonderZeichenErsetzen, "'", vbTextCompare) > 0 Then SonderZeichenErsetzen = Replace(SonderZeichenErsetzen, "'", "''", 1, -1, vbTextCompare)
        End If
    End Function
    ''' <summary>
    ''' Appends one line to the file, creating it if it is missing, using
    ''' System.Text.Encoding.Default; a caller that needs a fresh file must delete it first, as the
    ''' AVA paths do.
    ''' </summary>
    Sub SQLWrite(ByVal nPfad As String, ByVal nWert As String)
        Dim writer As New System.IO.StreamWriter(nPfad, True, System.Text.Encoding.Default)
        writer.WriteLine(nWert)
        writer.Close()
    End Sub
#End Region
    ''' <summary>
    ''' Reports whether an Allplan application object can be created; any failure, whether signalled
    ''' through Err or as an exception, gives False.
    ''' </summary>
    Public Function allplanBereit() As Boolean
        allplanBereit = True
        Try
            Err.Number = 0
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            If Err.Number <> 0 Then allplanBereit = False
            nAllApp = Nothing
        Catch ex As Exception
            allplanBereit = False
        End Try
    End Function
    ''' <summary>
    ''' Writes every project attribute type to the [Language] section as key Project&lt;ID&gt; with
    ''' its name, e.g. an attribute type with ID 12 named Scale gives Project12=Scale; items are
    ''' addressed 1-based up to Count.
    ''' </summary>
    Public Function AllplanSprache() As Boolean
        Try
            Dim nDebug As Boolean = False
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            Dim nAllPro As NALLCOMSERVERLib.AllplProject = nAllApp.ActiveProject
            Dim nMAX As Integer = nAllPro.AttributeTypes.Count
            Dim i As Integer
            For i = 1 To nMAX
                If nDebug Then
                    Debug.Print(i & " / " & nMAX & vbTab & nAllPro.AttributeTypes.Item(i).ID & "=" & nAllPro.AttributeTypes.Item(i).Name)
                Else
                    ' Progress is i*100/(nMAX+1), so it never reaches 100: with 3 attribute types
                    ' it reports 25, 50 and 75.
                    iniTMP.WertSchreiben("allcom", "Info", CStr(CLng((i * 100) / (nMAX + 1))))
                End If
                ' The Language entry is written in both modes; the debug flag only replaces the
                ' progress value with Debug output.
                iniTMP.WertSchreiben("Language", "Project" & CStr(nAllPro.AttributeTypes.Item(i).ID), CStr(nAllPro.AttributeTypes.Item(i).Name))
            Next i
            nAllPro = Nothing
            nAllApp = Nothing
            ' Reaching this point gives True; an exception anywhere, e.g. when there is no active
            ' project, leaves the default False.
            Return True
        Catch ex As Exception
        End Try
    End Function
    Public Function AllplanPrjAufruf() As Boolean
        Try
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            Dim nAllPro As NALLCOMSERVERLib.AllplProject = nAllApp.ActiveProject
            ' Name, path and owner of the active project are trimmed and stored in the [Projekt]
            ' section.
            iniTMP.WertSchreiben("Projekt", "Name", Trim(nAllPro.Name))
            iniTMP.WertSchreiben("Projekt", "Path", Trim(nAllPro.Path))
            iniTMP.WertSchreiben("Projekt", "Owner", Trim(nAllPro.Owner))
            nAllPro = Nothing
            nAllApp = Nothing
            Return True
        Catch ex As Exception
        End Try
    End Function
    Public Function AllplanIstPlanAktuell() As Boolean
        Try
            Dim nPNr As String
            ' True only when [allcom] Nr is numeric and equals the number of the active layout; a
            ' non-numeric Nr or any COM error gives False.
            nPNr = iniTMP.WertLesen("allcom", "Nr", "", 1024)
            If IsNumeric(nPNr) Then
                Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
                Dim nAllPro As NALLCOMSERVERLib.AllplProject = nAllApp.ActiveProject
                If nAllPro.ActiveLayout.Number = CLng(nPNr) Then AllplanIstPlanAktuell = True
                nAllPro = Nothing
                nAllApp = Nothing
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Function AllplanPlanWechsel() As Boolean
        Try
            Dim nPNr As String
            nPNr = iniTMP.WertLesen("allcom", "Nr", "", 1024)
            If IsNumeric(nPNr) Then
                Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
                Dim nAllPro As NALLCOMSERVERLib.AllplProject = nAllApp.ActiveProject
                ' The layout is switched only when a different one is active; ApplyProject follows
                ' ChangeActiveLayout, and the document for ShowAll is fetched only after that.
                If nAllPro.ActiveLayout.Number <> CLng(nPNr) Then
                    nAllPro.ChangeActiveLayout(CLng(nPNr))
                    nAllApp.ApplyProject()
                    Dim nAllDoc As NALLCOMSERVERLib.AllplDocument = nAllApp.ActiveDocument
                    nAllDoc.ShowAll()
                    nAllDoc = Nothing
                End If
                nAllPro = Nothing
                nAllApp = Nothing
            End If
            ' Also returns True when Nr is not numeric, in which case Allplan is not touched at
            ' all.
            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns the room's Name or Function for nBereich equal to Name or Function (exact case); any
    ''' other value or a COM error gives an empty string.
    ''' </summary>
    Public Function AllplanRaumName(ByVal nAllplanRoom As NALLCOMSERVERLib.Room, ByVal nBereich As String) As String
        AllplanRaumName = ""
        Try
            If nBereich = "Name" Then
                AllplanRaumName = nAllplanRoom.Name
            ElseIf nBereich = "Function" Then
                AllplanRaumName = nAllplanRoom.Function
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reads the active layout and produces SQL for the project database: DELETE and INSERT
    ''' statements for table Index, then one UPDATE for table Plan built from a comma-prefixed list
    ''' of assignments. [allcom] PRJpfad must be an existing folder containing plan.mdb, otherwise
    ''' the function returns False before Allplan is contacted.
    ''' </summary>
    Public Function AllplanPlanLesenV0() As Boolean
        Try
            ' Translation file named by Language and Version joined without a separator, e.g.
            ' Language ab and Version 7 give AddOn\ab7.ini below the program folder.
            Dim nAddOn As New INIunicode(PVpfad & "\AddOn\" & iniTMP.WertLesen("allcom", "Language", "", 1024) & iniTMP.WertLesen("allcom", "Version", "", 1024) & ".ini")
            Dim nPRJPath As String = iniTMP.WertLesen("allcom", "PRJpfad", "", 1024)
            If Not System.IO.Directory.Exists(nPRJPath) Then Exit Function
            Dim nPRJini As New INIunicode(nPRJPath & "\PlanVerw.ini")
            If Not System.IO.File.Exists(nPRJPath & "\plan.mdb") Then Exit Function
            ' With [Index] prj=true in the project's PlanVerw.ini, revision labels come from that
            ' file, otherwise from the program's planverw.ini.
            Dim PRJautonummer As Boolean = LCase(nPRJini.WertLesen("Index", "prj", "", 1024)) = LCase("true")
            Dim Index_z As Long = 100
            ' IndexZeichen is the number of leading characters cut from each revision memo; it
            ' defaults to 100 when missing or not numeric.
            If IsNumeric(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024)) Then Index_z = CLng(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024))
            Dim nSQL As String = ""
            Dim nIndex As String, nIndexdat As String
            Dim nIndexZeit As DateTime
            Dim nCheckName As String = ""
            Dim nIndex_Nr, nIndex_Index, nIndex_Memo, nIndex_Datum, nIndex_Bearbeiter As Object
            Dim nFrei_Datum, nFrei_Bearbeiter As Object
            Dim nJob_Memo, nJob_Name, nJob_Datum, nJob_Bearbeiter As Object
            Dim nMerkmal, nIBEARNAME As String
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            Dim nActiveLayout As NALLCOMSERVERLib.AllplLayout = nAllApp.ActiveProject.ActiveLayout
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Plan)...")
            iniTMP.WertSchreiben("ToDo", "PNr", CStr(nActiveLayout.Number))
            ' Each assignment starts with a comma; the first comma is stripped just before the
            ' UPDATE is written.
            nSQL = nSQL & ",[Name]='" & SonderZeichenErsetzen(nActiveLayout.Name) & "'"
            nSQL = nSQL & ",[Bezeichnung]='" & SonderZeichenErsetzen(nActiveLayout.Label) & "'"
            nSQL = nSQL & ",[Gliederung]='" & SonderZeichenErsetzen(nActiveLayout.HierarchyCode) & "'"
            nSQL = nSQL & ",[Index]='" & SonderZeichenErsetzen(nActiveLayout.RevIndex) & "'"
            ' Allplan's display mode and type values are used as keys in the translation file; an
            ' empty lookup becomes a single space so the column still receives a non-empty string.
            nIndex = nAddOn.WertLesen("PlanDisplaymodeRead", nActiveLayout.DisplayMode, "", 1024)
            If Trim(nIndex) = "" Then nIndex = " "
            nIndexdat = nAddOn.WertLesen("PlanTypeRead", nActiveLayout.Type, "", 1024)
            If Trim(nIndexdat) = "" Then nIndexdat = " "
            nSQL = nSQL & ",[Darstellung]='" & SonderZeichenErsetzen(nIndex) & "'"
            nSQL = nSQL & ",[Typ]='" & SonderZeichenErsetzen(nIndexdat) & "'"
            ' Defaults in case GetChecked fails: release date SQL Null and release name a single
            ' space.
            nIndex = "Null" : nIndexdat = " "
            Try
                nActiveLayout.GetChecked(nIndexZeit, nCheckName)
                ' A zero Date, or the fixed date compared below together with an empty checker
                ' name, is treated as not released and stored as Null; any other date goes in as
                ' an Access-style #MM-dd-yyyy# literal.
                If IsDate(nIndexZeit) Then
                    If nIndexZeit = CDate("00:00:00") Then
                        nIndex = "Null"
                    Else
                        If Format(nIndexZeit, "MM-dd-yyyy") = "11-30-1999" AndAlso nCheckName.Trim = "" Then
                            nIndex = "Null"
                        Else
                            nIndex = "#" & Format(nIndexZeit, "MM-dd-yyyy") & "#"
                        End If
                    End If
                End If
                nIndexdat = nCheckName
                If nIndexdat = "" Then nIndexdat = " "
            Catch ex As Exception
            End Try
            nSQL = nSQL & ",[Freigabe_Datum]=" & nIndex
            nSQL = nSQL & ",[Freigabe_Name]='" & SonderZeichenErsetzen(nIndexdat) & "'"
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Index)...")
            ' Date for index row 0 and for the no-revision case: today, replaced by the layout's
            ' creation date when that is set and not the zero Date.
            Dim nIBEARDATprj As String = Format(Now.Date, "MM-dd-yyyy")
            Try
                If IsDate(nActiveLayout.CreationDate) Then
                    If nActiveLayout.CreationDate = CDate("00:00:00") Then
                    Else
                        nIBEARDATprj = Format(nActiveLayout.CreationDate, "MM-dd-yyyy")
                    End If
                End If
            Catch ex As Exception
            End Try
            nIBEARNAME = nActiveLayout.Originator
            ' An empty originator or a bare question mark becomes " ?", so the editor column is
            ' never empty.
            If Trim(nIBEARNAME) = "" Or nIBEARNAME = "?" Then nIBEARNAME = " ?"
            ' The Begrenzung limit is taken from the project ini, then from the program ini, else
            ' 100; here it only selects which of the two branches below runs.
            nMerkmal = Trim(nPRJini.WertLesen("Index", "Begrenzung", "", 1024))
            If Not IsNumeric(nMerkmal) Then nMerkmal = iniPRG.WertLesen("Index", "Begrenzung", "", 1024)
            If Not IsNumeric(nMerkmal) Then nMerkmal = "100"
            ' The full rewrite runs when the limit is 100 or IndexZeichen is positive, which holds
            ' with the defaults; otherwise a single pipe-separated line starting with |1| and
            ' carrying three statements is written instead, and Allplan's revisions are not read.
            If nMerkmal = "100" Or Index_z > 0 Then
                ' Rows for this layout are replaced: all are deleted, row 0 is re-created with the
                ' creation date and originator, then one row is added per Allplan revision,
                ' numbered from 1.
                SQLWrite(sqlDat, "DELETE FROM [Index] where [Nr] = " & nActiveLayout.Number)
                SQLWrite(sqlDat, "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & nActiveLayout.Number & ",0,#" & nIBEARDATprj & "#,'" & SonderZeichenErsetzen(nIBEARNAME) & "')")
                ' GetAlteration fills eleven parallel arrays; only the number array (for the
                ' count), memo, date and editor are used here.
                nActiveLayout.GetAlteration(nIndex_Nr, nIndex_Index, nIndex_Memo, nIndex_Datum, nIndex_Bearbeiter, nJob_Memo, nFrei_Datum, nFrei_Bearbeiter, nJob_Name, nJob_Datum, nJob_Bearbeiter)
                ' With no revisions, the Plan row's current-revision columns get 0, empty texts
                ' and row 0's date and originator.
                If UBound(nIndex_Nr) < 0 Then
                    nSQL = nSQL & ",[Iindex_Nr]=0"
                    nSQL = nSQL & ",[Iindex]=''"
                    nSQL = nSQL & ",[Idatum]=#" & nIBEARDATprj & "#"
                    nSQL = nSQL & ",[IBearbeiter]='" & SonderZeichenErsetzen(nIBEARNAME) & "'"
                    nSQL = nSQL & ",[IBemerkung]=''"
                Else
                    For i As Integer = 0 To UBound(nIndex_Nr)
                        nIndex = CStr(nIndex_Memo(i))
                        ' Cuts the first Index_z characters, e.g. Index_z 3 turns ABC-note into
                        ' -note; a memo not longer than Index_z is kept whole, so the default of
                        ' 100 normally keeps it unchanged.
                        If Index_z > 0 AndAlso Index_z < nIndex.Length Then nIndex = Right(nIndex, Len(nIndex) - Index_z)
                        ' Apostrophes are removed from the memo rather than doubled.
                        If InStr(1, nIndex, "'", vbTextCompare) > 0 Then nIndex = Replace(nIndex, "'", "", 1, -1, vbTextCompare)
                        Dim nWert As String = ""
                        ' The revision's label text is the value of key i+1 in [index] of the
                        ' chosen ini, not Allplan's own index value; e.g. the second revision
                        ' reads key 2.
                        If PRJautonummer Then
                            nWert = nPRJini.WertLesen("index", CStr(i + 1), "", 1024)
                        Else
                            nWert = iniPRG.WertLesen("index", CStr(i + 1), "", 1024)
                        End If
                        ' Each revision row gets its date as a #MM-dd-yyyy# literal, and label,
                        ' editor and memo passed through SonderZeichenErsetzen.
                        SQLWrite(sqlDat, "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(" & nActiveLayout.Number & "," & CStr(i + 1) & ",'" & SonderZeichenErsetzen(nWert) & "',#" & Format(CDate(nIndex_Datum(i)), "MM-dd-yyyy") & "#,'" & SonderZeichenErsetzen(CStr(nIndex_Bearbeiter(i))) & "','" & SonderZeichenErsetzen(nIndex) & "')")
                        ' The last revision also becomes the Plan row's current revision.
                        If i = UBound(nIndex_Nr) Then
                            nSQL = nSQL & ",[Iindex_Nr]=" & CStr(i + 1)
                            nSQL = nSQL & ",[Iindex]='" & SonderZeichenErsetzen(nWert) & "'"
                            nSQL = nSQL & ",[Idatum]=#" & Format(CDate(nIndex_Datum(i)), "MM-dd-yyyy") & "#"
                            nSQL = nSQL & ",[IBearbeiter]='" & SonderZeichenErsetzen(CStr(nIndex_Bearbeiter(i))) & "'"
                            nSQL = nSQL & ",[IBemerkung]='" & SonderZeichenErsetzen(nIndex) & "'"
                        End If
                    Next i
                End If
            Else
                SQLWrite(sqlDat, "|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & nActiveLayout.Number & ",0,#" & nIBEARDATprj & "#,'" & SonderZeichenErsetzen(nIBEARNAME) & "')|UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#" & nIBEARDATprj & "#,[IBearbeiter]='" & SonderZeichenErsetzen(nIBEARNAME) & "',[IBemerkung]='' where Nr =" & nActiveLayout.Number & "|Update Index set Datum=#" & nIBEARDATprj & "#,Bearbeiter='" & SonderZeichenErsetzen(nIBEARNAME) & "' where Nr = " & nActiveLayout.Number & " and Index_Nr=0")
            End If
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Eigen)...")
            Try
                ' Area goes into Merkmal03 only when RaumArea, or PlanArea if RaumArea is empty,
                ' is true. Both paper sides are divided by 1000, multiplied and scaled by
                ' RaumAreaFaktor (default 1), then formatted with RaumAreaFormat (default
                ' ##,##0.000): 1000 by 500 with factor 1 gives 0.500, with separators following
                ' the current culture.
                Dim nRAumArea As String = iniPRG.WertLesen("Version", "RaumArea", "", 1024)
                If nRAumArea = "" Then nRAumArea = iniPRG.WertLesen("Version", "PlanArea", "", 1024)
                If LCase(nRAumArea) = LCase("true") Then
                    Dim nFormat As String = iniPRG.WertLesen("Version", "RaumAreaFormat", "", 1024)
                    If nFormat = "" Then nFormat = "##,##0.000"
                    Dim nFactor As String = iniPRG.WertLesen("Version", "RaumAreaFaktor", "", 1024)
                    If Not IsNumeric(nFactor) Then nFactor = "1"
                    Dim nPaperSizeX As Double = 0, nPaperSizeY As Double = 0
                    nActiveLayout.PaperSize(nPaperSizeX, nPaperSizeY)
                    nSQL = nSQL & ",[Merkmal03]='" & Format(CDbl((nPaperSizeX / 1000) * (nPaperSizeY / 1000) * CDbl(nFactor)), nFormat) & "'"
                End If
            Catch ex As Exception
            End Try
            Try
                ' Room attribute names are matched case-insensitively as <AllplanWert> 01 to 20
                ' for Wert01 to Wert20 and <AllplanMerkmal> 01 and 02 for Size and Scale; e.g.
                ' AllplanWert PV makes an attribute named pv 07 fill Wert07.
                Dim nAllplanWert As String = iniTMP.WertLesen("allcom", "AllplanWert", "", 1024)
                Dim nAllplanMerkmal As String = iniTMP.WertLesen("allcom", "AllplanMerkmal", "", 1024)
                Dim nAllplanExtend As String = LCase(iniTMP.WertLesen("allcom", "AllplanExtend", "", 1024))
                Dim nAllplanPROJWert As String = iniTMP.WertLesen("allcom", "AllplanExtend", "", 1024)
                ' The room scan and every assignment inside it depend on [allcom] AllplanExtend
                ' being true.
                If LCase(nAllplanPROJWert) = LCase("true") Then
                    Dim cadFilter As New NALLCOMSERVERLib.CadElementFilter
                    Dim nAllDoc As NALLCOMSERVERLib.AllplDocument = nAllApp.ActiveDocument
                    cadFilter.SetFilterAllRooms()
                    Dim nCadElements As NALLCOMSERVERLib.CadElements = nAllDoc.Select(cadFilter)
                    If nCadElements.Count > 0 Then
                        For Each nAllplanRoom As NALLCOMSERVERLib.Room In nCadElements
                            For Each nattr As Object In nAllplanRoom.Attributes
                                Select Case LCase(nattr.Name)
                                    ' The InStr check keeps the first value found for a column, so
                                    ' with several rooms the first room enumerated that carries
                                    ' the attribute wins.
                                    Case LCase(nAllplanWert & " 01") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert01]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert01]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 02") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert02]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert02]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 03") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert03]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert03]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 04") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert04]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert04]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 05") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert05]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert05]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 06") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert06]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert06]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 07") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert07]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert07]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 08") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert08]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert08]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 09") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert09]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert09]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 10") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert10]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert10]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 11") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert11]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert11]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 12") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert12]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert12]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 13") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert13]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert13]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 14") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert14]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert14]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 15") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert15]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert15]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 16") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert16]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert16]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 17") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert17]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert17]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 18") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert18]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert18]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 19") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert19]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert19]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanWert & " 20") : If nAllplanExtend = "true" And InStr(nSQL, "[Wert20]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Wert20]='" & SonderZeichenErsetzen(nattr.Value) & "'"

                                    Case LCase(nAllplanMerkmal & " 01") : If nAllplanExtend = "true" And InStr(nSQL, "[Size]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Size]='" & SonderZeichenErsetzen(nattr.Value) & "'"
                                    Case LCase(nAllplanMerkmal & " 02") : If nAllplanExtend = "true" And InStr(nSQL, "[Scale]", vbTextCompare) = 0 Then nSQL = nSQL & ",[Scale]='" & SonderZeichenErsetzen(nattr.Value) & "'"

                                End Select
                            Next
                        Next
                    End If
                    nCadElements = Nothing
                    nAllDoc = Nothing
                    cadFilter = Nothing
                End If
            Catch ex As Exception
            End Try
            If nSQL <> "" Then
                ' Dropping the first character removes the leading comma: ,[Name]='A',[Typ]='B'
                ' becomes [Name]='A',[Typ]='B'.
                nSQL = Right(nSQL, Len(nSQL) - 1)
                SQLWrite(sqlDat, "UPDATE [Plan] set " & nSQL & " where Nr =" & nActiveLayout.Number)
            End If
            nActiveLayout = Nothing
            nAllApp = Nothing
            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Same flow and SQL as AllplanPlanLesenV0, except that Wert01 to Wert&lt;PRJDB&gt;, Size and
    ''' Scale come from the layout's own values instead of room attributes; index rows and the area
    ''' calculation are built in the same way.
    ''' </summary>
    Public Function AllplanPlanLesenV1() As Boolean
        Try
            Dim nAddOn As New INIunicode(PVpfad & "\AddOn\" & iniTMP.WertLesen("allcom", "Language", "", 1024) & iniTMP.WertLesen("allcom", "Version", "", 1024) & ".ini")
            Dim nPRJPath As String = iniTMP.WertLesen("allcom", "PRJpfad", "", 1024)
            If Not System.IO.Directory.Exists(nPRJPath) Then Exit Function
            Dim nPRJini As New INIunicode(nPRJPath & "\PlanVerw.ini")
            If Not System.IO.File.Exists(nPRJPath & "\plan.mdb") Then Exit Function
            Dim PRJautonummer As Boolean = LCase(nPRJini.WertLesen("Index", "prj", "", 1024)) = LCase("true")
            Dim Index_z As Long = 100
            If IsNumeric(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024)) Then Index_z = CLng(iniTMP.WertLesen("allcom", "IndexZeichen", "", 1024))
            ' PRJDB sets how many Wert columns are filled; it defaults to 20.
            Dim PRJDatenBank As Long = 20
            If IsNumeric(iniTMP.WertLesen("allcom", "PRJDB", "", 1024)) Then PRJDatenBank = CLng(iniTMP.WertLesen("allcom", "PRJDB", "", 1024))
            Const wertSIZE As Integer = 20
            Dim Size_w As Integer = -1
            ' [Allplan] Size in the program ini names the 1-based value slot that holds the size;
            ' the default -1 means no slot is skipped and no Size column is written.
            If IsNumeric(iniPRG.WertLesen("Allplan", "Size", "", 1024)) Then Size_w = CInt(iniPRG.WertLesen("Allplan", "Size", "", 1024))
            Dim nSQL As String = ""
            Dim wert_n As UInteger = 0
            Dim nIndex As String, nIndexdat As String
            Dim nIndexZeit As DateTime
            Dim nCheckName As String = ""
            Dim nIndex_Nr, nIndex_Index, nIndex_Memo, nIndex_Datum, nIndex_Bearbeiter As Object
            Dim nFrei_Datum, nFrei_Bearbeiter As Object
            Dim nJob_Memo, nJob_Name, nJob_Datum, nJob_Bearbeiter As Object
            Dim nMerkmal, nIBEARNAME As String
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            Dim nActiveLayout As NALLCOMSERVERLib.AllplLayout = nAllApp.ActiveProject.ActiveLayout
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Plan)...")
            iniTMP.WertSchreiben("ToDo", "PNr", CStr(nActiveLayout.Number))
            nSQL = nSQL & ",[Name]='" & SonderZeichenErsetzen(nActiveLayout.Name) & "'"
            nSQL = nSQL & ",[Bezeichnung]='" & SonderZeichenErsetzen(nActiveLayout.Label) & "'"
            nSQL = nSQL & ",[Gliederung]='" & SonderZeichenErsetzen(nActiveLayout.HierarchyCode) & "'"
            nSQL = nSQL & ",[Index]='" & SonderZeichenErsetzen(nActiveLayout.RevIndex) & "'"
            nIndex = nAddOn.WertLesen("PlanDisplaymodeRead", nActiveLayout.DisplayMode, "", 1024)
            If Trim(nIndex) = "" Then nIndex = " "
            nIndexdat = nAddOn.WertLesen("PlanTypeRead", nActiveLayout.Type, "", 1024)
            If Trim(nIndexdat) = "" Then nIndexdat = " "
            nSQL = nSQL & ",[Darstellung]='" & SonderZeichenErsetzen(nIndex) & "'"
            nSQL = nSQL & ",[Typ]='" & SonderZeichenErsetzen(nIndexdat) & "'"
            ' Wert n reads Value(n-1), so Wert01 is slot 0; e.g. Size_w 5 skips Wert05 here and
            ' sends slot 4 to the Size column below.
            For wert_n = 1 To CUInt(PRJDatenBank)
                If wert_n <> Size_w Then
                    Try
                        nSQL = nSQL & ",[Wert" & Format(wert_n, "00") & "]='" & SonderZeichenErsetzen(nActiveLayout.Value(wert_n - 1)) & "'"
                    Catch ex As System.Runtime.InteropServices.COMException
                        ' When the layout has fewer values, every column from this one up to PRJDB
                        ' is written as an empty string and the outer loop stops, e.g. a failure
                        ' at 12 with PRJDB 20 blanks Wert12 to Wert20. Any other COM error just
                        ' leaves that column out and the loop goes on.
                        If ex.ErrorCode = OLE_E_ENUM_NOMORE Then
                            Debug.Print(" => es fehlen die Freien Attribute " & wert_n & " bis " & PRJDatenBank)
                            For wert_n2 As ULong = wert_n To PRJDatenBank
                                nSQL = nSQL & ",[Wert" & Format(wert_n2, "00") & "]=''"
                            Next
                            Exit For
                        End If
                    End Try
                End If
            Next
            ' Scale comes from the layout's Scales text.
            nSQL = nSQL & ",[Scale]='" & SonderZeichenErsetzen(nActiveLayout.Scales) & "'"
            ' Size is read only when its slot lies between 1 and wertSIZE; a missing value gives
            ' an empty Size, and any other COM error leaves the column out.
            If Size_w >= 1 And Size_w <= wertSIZE Then
                Try
                    nSQL = nSQL & ",[Size]='" & SonderZeichenErsetzen(nActiveLayout.Value(Size_w - 1)) & "'"
                Catch ex As System.Runtime.InteropServices.COMException
                    If ex.ErrorCode = OLE_E_ENUM_NOMORE Then
                        nSQL = nSQL & ",[Size]=''"
                    End If
                End Try
            End If
            nIndex = "Null" : nIndexdat = " "
            Try
                nActiveLayout.GetChecked(nIndexZeit, nCheckName)
                If IsDate(nIndexZeit) Then
                    If nIndexZeit = CDate("00:00:00") Then
                        nIndex = "Null"
                    Else
                        If Format(nIndexZeit, "MM-dd-yyyy") = "11-30-1999" AndAlso nCheckName.Trim = "" Then
                            nIndex = "Null"
                        Else
                            nIndex = "#" & Format(nIndexZeit, "MM-dd-yyyy") & "#"
                        End If
                    End If
                End If
                nIndexdat = nCheckName
                If nIndexdat = "" Then nIndexdat = " "
            Catch ex As Exception
            End Try
            nSQL = nSQL & ",[Freigabe_Datum]=" & nIndex
            nSQL = nSQL & ",[Freigabe_Name]='" & SonderZeichenErsetzen(nIndexdat) & "'"
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Index)...")
            Dim nIBEARDATprj As String = Format(Now.Date, "MM-dd-yyyy")
            Try
                If IsDate(nActiveLayout.CreationDate) Then
                    If nActiveLayout.CreationDate = CDate("00:00:00") Then
                    Else
                        nIBEARDATprj = Format(nActiveLayout.CreationDate, "MM-dd-yyyy")
                    End If
                End If
            Catch ex As Exception
            End Try
            nIBEARNAME = nActiveLayout.Originator
            If Trim(nIBEARNAME) = "" Or nIBEARNAME = "?" Then nIBEARNAME = " ?"
            nMerkmal = Trim(nPRJini.WertLesen("Index", "Begrenzung", "", 1024))
            If Not IsNumeric(nMerkmal) Then nMerkmal = iniPRG.WertLesen("Index", "Begrenzung", "", 1024)
            If Not IsNumeric(nMerkmal) Then nMerkmal = "100"
            If nMerkmal = "100" Or Index_z > 0 Then
                SQLWrite(sqlDat, "DELETE FROM [Index] where [Nr] = " & nActiveLayout.Number)
                SQLWrite(sqlDat, "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & nActiveLayout.Number & ",0,#" & nIBEARDATprj & "#,'" & SonderZeichenErsetzen(nIBEARNAME) & "')")
                nActiveLayout.GetAlteration(nIndex_Nr, nIndex_Index, nIndex_Memo, nIndex_Datum, nIndex_Bearbeiter, nJob_Memo, nFrei_Datum, nFrei_Bearbeiter, nJob_Name, nJob_Datum, nJob_Bearbeiter)
                If UBound(nIndex_Nr) < 0 Then
                    nSQL = nSQL & ",[Iindex_Nr]=0"
                    nSQL = nSQL & ",[Iindex]=''"
                    nSQL = nSQL & ",[Idatum]=#" & nIBEARDATprj & "#"
                    nSQL = nSQL & ",[IBearbeiter]='" & SonderZeichenErsetzen(nIBEARNAME) & "'"
                    nSQL = nSQL & ",[IBemerkung]=''"
                Else
                    For i As Integer = 0 To UBound(nIndex_Nr)
                        nIndex = CStr(nIndex_Memo(i))
                        If Index_z > 0 AndAlso Index_z < nIndex.Length Then nIndex = Right(nIndex, Len(nIndex) - Index_z)
                        If InStr(1, nIndex, "'", vbTextCompare) > 0 Then nIndex = Replace(nIndex, "'", "", 1, -1, vbTextCompare)
                        Dim nWert As String = ""
                        If PRJautonummer Then
                            nWert = nPRJini.WertLesen("index", CStr(i + 1), "", 1024)
                        Else
                            nWert = iniPRG.WertLesen("index", CStr(i + 1), "", 1024)
                        End If
                        SQLWrite(sqlDat, "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(" & nActiveLayout.Number & "," & CStr(i + 1) & ",'" & SonderZeichenErsetzen(nWert) & "',#" & Format(CDate(nIndex_Datum(i)), "MM-dd-yyyy") & "#,'" & SonderZeichenErsetzen(CStr(nIndex_Bearbeiter(i))) & "','" & SonderZeichenErsetzen(nIndex) & "')")
                        If i = UBound(nIndex_Nr) Then
                            nSQL = nSQL & ",[Iindex_Nr]=" & CStr(i + 1)
                            nSQL = nSQL & ",[Iindex]='" & SonderZeichenErsetzen(nWert) & "'"
                            nSQL = nSQL & ",[Idatum]=#" & Format(CDate(nIndex_Datum(i)), "MM-dd-yyyy") & "#"
                            nSQL = nSQL & ",[IBearbeiter]='" & SonderZeichenErsetzen(CStr(nIndex_Bearbeiter(i))) & "'"
                            nSQL = nSQL & ",[IBemerkung]='" & SonderZeichenErsetzen(nIndex) & "'"
                        End If
                    Next i
                End If
            Else
                SQLWrite(sqlDat, "|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(" & nActiveLayout.Number & ",0,#" & nIBEARDATprj & "#,'" & SonderZeichenErsetzen(nIBEARNAME) & "')|UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#" & nIBEARDATprj & "#,[IBearbeiter]='" & SonderZeichenErsetzen(nIBEARNAME) & "',[IBemerkung]='' where Nr =" & nActiveLayout.Number & "|Update Index set Datum=#" & nIBEARDATprj & "#,Bearbeiter='" & SonderZeichenErsetzen(nIBEARNAME) & "' where Nr = " & nActiveLayout.Number & " and Index_Nr=0")
            End If
            iniTMP.WertSchreiben("allcom", "Info", "Planattribute aus Allplan lesen (Eigen)...")
            Try
                Dim nRAumArea As String = iniPRG.WertLesen("Version", "RaumArea", "", 1024)
                If nRAumArea = "" Then nRAumArea = iniPRG.WertLesen("Version", "PlanArea", "", 1024)
                If LCase(nRAumArea) = LCase("true") Then
                    Dim nFormat As String = iniPRG.WertLesen("Version", "RaumAreaFormat", "", 1024)
                    If nFormat = "" Then nFormat = "##,##0.000"
                    Dim nFactor As String = iniPRG.WertLesen("Version", "RaumAreaFaktor", "", 1024)
                    If Not IsNumeric(nFactor) Then nFactor = "1"
                    Dim nPaperSizeX As Double = 0, nPaperSizeY As Double = 0
                    nActiveLayout.PaperSize(nPaperSizeX, nPaperSizeY)
                    nSQL = nSQL & ",[Merkmal03]='" & Format(CDbl((nPaperSizeX / 1000) * (nPaperSizeY / 1000) * CDbl(nFactor)), nFormat) & "'"
                End If
            Catch ex As Exception
            End Try
            If nSQL <> "" Then
                nSQL = Right(nSQL, Len(nSQL) - 1)
                SQLWrite(sqlDat, "UPDATE [Plan] set " & nSQL & " where Nr =" & nActiveLayout.Number)
            End If
            nActiveLayout = Nothing
            nAllApp = Nothing
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Each save part is enabled by a key of the same name in its own section set to "true", e.g.
    ''' [SaveIndex] SaveIndex=true. Every value in these sections has one leading character that is
    ''' dropped before use. A stored "_Plan A" writes "Plan A", a stored "_" writes "", and a
    ''' missing key leaves the Allplan value unchanged. With nLayoutWerte (V1) the [SaveEigen] values go
    ''' to the layout itself instead of the rooms.
    ''' </summary>
    Public Function AllplanPlanSpeichernV0(Optional nLayoutWerte As Boolean = False) As Boolean
        Try
            Dim SaveAllplanPRJAttribut As Boolean, SaveAllplanPlanAttribut As Boolean
            Dim SaveAllplanIndexAttribut As Boolean, SaveAllplanEigenAttribut As Boolean, SaveAllplanMakroAttribut As Boolean
            Dim nAllplanWert As String, nAllplanMerkmal As String, nAllplanRoomID As String
            Dim TMPText As String
            ' Each part is enabled independently, and every flag stays False when its key is
            ' missing.
            If LCase(iniTMP.WertLesen("SavePrj", "SavePrj", "", 1024)) = LCase("true") Then SaveAllplanPRJAttribut = True Else SaveAllplanPRJAttribut = False
            If LCase(iniTMP.WertLesen("SavePlan", "SavePlan", "", 1024)) = LCase("true") Then SaveAllplanPlanAttribut = True Else SaveAllplanPlanAttribut = False
            If LCase(iniTMP.WertLesen("SaveIndex", "SaveIndex", "", 1024)) = LCase("true") Then SaveAllplanIndexAttribut = True Else SaveAllplanIndexAttribut = False
            If LCase(iniTMP.WertLesen("SaveEigen", "SaveEigen", "", 1024)) = LCase("true") Then SaveAllplanEigenAttribut = True Else SaveAllplanEigenAttribut = False
            If LCase(iniTMP.WertLesen("SaveDok", "SaveDok", "", 1024)) = LCase("true") Then SaveAllplanMakroAttribut = True Else SaveAllplanMakroAttribut = False
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            Dim nAllPro As NALLCOMSERVERLib.AllplProject = nAllApp.ActiveProject
            If SaveAllplanPRJAttribut Then
                'Projektwerte übertragen
                iniTMP.WertSchreiben("allcom", "Info", "Projektattribute in Allplan speichern ... ")
                ' Attributes is a two-row array: row 0 holds names and row 1 values, indexed by
                ' column d; a value is replaced only when [SavePrj] has a key equal to that
                ' attribute's name.
                Dim tmpPRJ As Object = nAllPro.Attributes
                Dim d As Integer
                For d = 0 To UBound(tmpPRJ, 2)
                    TMPText = iniTMP.WertLesen("SavePrj", tmpPRJ(0, d), "", 1024)
                    If Len(TMPText) >= 1 Then tmpPRJ(1, d) = Right(TMPText, Len(TMPText) - 1)
                Next
                ' The edited array is assigned back to the project and then applied.
                nAllPro.Attributes = tmpPRJ
                nAllPro.ApplyAttributes()
            End If
            ' The layout is opened when plan or index values are saved, and in V1 also for the
            ' extended values; its attributes are applied once at the end of this block.
            If SaveAllplanPlanAttribut Or SaveAllplanIndexAttribut Or (nLayoutWerte And SaveAllplanEigenAttribut) Then
                'PlanWerte sichern
                Dim nAllLay As NALLCOMSERVERLib.AllplLayout = nAllApp.ActiveProject.ActiveLayout
                If SaveAllplanPlanAttribut Then
                    iniTMP.WertSchreiben("allcom", "Info", "Planattribute in Allplan speichern ... ")
                    TMPText = iniTMP.WertLesen("SavePlan", "Name", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.Name = Right(TMPText, Len(TMPText) - 1)
                    TMPText = iniTMP.WertLesen("SavePlan", "Label", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.Label = Right(TMPText, Len(TMPText) - 1)
                    TMPText = iniTMP.WertLesen("SavePlan", "Index", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.RevIndex = Right(TMPText, Len(TMPText) - 1)
                    TMPText = iniTMP.WertLesen("SavePlan", "HierarchyCode", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.HierarchyCode = Right(TMPText, Len(TMPText) - 1)
                    TMPText = iniTMP.WertLesen("SavePlan", "DisplayMode", "", 1024)
                    ' Display mode and type are trimmed after the leading character is removed;
                    ' the plain text fields are not trimmed.
                    If Len(TMPText) >= 1 Then nAllLay.DisplayMode = Trim(Right(TMPText, Len(TMPText) - 1))
                    TMPText = iniTMP.WertLesen("SavePlan", "Type", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.Type = Trim(Right(TMPText, Len(TMPText) - 1))
                    Dim IndexBear As String = ""
                    Dim IndexDate As DateTime
                    TMPText = iniTMP.WertLesen("SavePlan", "SetChecked_Name", "", 1024)
                    If Len(TMPText) >= 1 Then IndexBear = Right(TMPText, Len(TMPText) - 1)
                    TMPText = iniTMP.WertLesen("SavePlan", "SetChecked_Date", "", 1024)
                    ' SetChecked is called only with a valid date; a checker name without a date
                    ' is never written.
                    If Len(TMPText) >= 1 Then
                        TMPText = Right(TMPText, Len(TMPText) - 1)
                        If IsDate(TMPText) Then
                            IndexDate = CDate(TMPText)
                            nAllLay.SetChecked(IndexDate, IndexBear)
                        End If
                    End If
                End If
                If SaveAllplanIndexAttribut Then
                    iniTMP.WertSchreiben("allcom", "Info", "Planindex in Allplan speichern ... ")
                    ' Anzahl gives the number of revisions; a missing or non-numeric value means
                    ' 0, and then empty arrays are passed to SetAlteration.
                    Dim IndexCount As Long = 0
                    TMPText = iniTMP.WertLesen("SaveIndex", "Anzahl", "", 1024)
                    If IsNumeric(TMPText) Then IndexCount = CLng(TMPText)
                    Dim IndexINDEX(IndexCount - 1) As Integer
                    Dim IndexPOS(IndexCount - 1) As String
                    Dim IndexNr(IndexCount - 1) As String
                    Dim IndexDate(IndexCount - 1) As DateTime
                    Dim IndexMemo(IndexCount - 1) As String
                    Dim IndexFBEAR(IndexCount - 1) As String
                    Dim IndexFDate(IndexCount - 1) As DateTime
                    Dim IndexJOB(IndexCount - 1) As String
                    Dim IndexJOBBEAR(IndexCount - 1) As String
                    Dim IndexJOBDate(IndexCount - 1) As DateTime
                    Dim IndexJOBMemo(IndexCount - 1) As String
                    If IndexCount <= 0 Then
                        IndexINDEX = {}
                        IndexPOS = {}
                        IndexNr = {}
                        IndexDate = {}
                        IndexMemo = {}
                        IndexFBEAR = {}
                        IndexFDate = {}
                        IndexJOB = {}
                        IndexJOBBEAR = {}
                        IndexJOBDate = {}
                        IndexJOBMemo = {}
                    Else
                        Dim ii As Long
                        For ii = 1 To IndexCount
                            ' For revision ii the keys ii.Index, ii.Name, ii.Datum and ii.Memo are
                            ' read, e.g. 2.Memo for the second one; the first array is always 0,
                            ' and job and release fields stay empty.
                            IndexINDEX(ii - 1) = 0
                            TMPText = iniTMP.WertLesen("SaveIndex", ii & ".Index", "", 1024)
                            If Len(TMPText) >= 1 Then IndexPOS(ii - 1) = Right(TMPText, Len(TMPText) - 1) Else IndexPOS(ii - 1) = ""
                            TMPText = iniTMP.WertLesen("SaveIndex", ii & ".Name", "", 1024)
                            If Len(TMPText) >= 1 Then IndexNr(ii - 1) = Right(TMPText, Len(TMPText) - 1) Else IndexNr(ii - 1) = ""
                            TMPText = iniTMP.WertLesen("SaveIndex", ii & ".Datum", "", 1024)
                            If Len(TMPText) >= 1 Then TMPText = Right(TMPText, Len(TMPText) - 1) Else TMPText = ""
                            If IsDate(TMPText) Then
                                ' A valid date gets the time 18:00:00 appended before conversion;
                                ' a missing or invalid date becomes the current time.
                                IndexDate(ii - 1) = CDate(String.Format("{0:MM/dd/yyyy HH:MM:SS}", TMPText & " 18:00:00"))
                            Else
                                IndexDate(ii - 1) = Now
                            End If
                            TMPText = iniTMP.WertLesen("SaveIndex", ii & ".Memo", "", 1024)
                            If Len(TMPText) >= 1 Then IndexMemo(ii - 1) = Right(TMPText, Len(TMPText) - 1) Else IndexMemo(ii - 1) = ""
                            IndexFBEAR(ii - 1) = ""
                            IndexJOB(ii - 1) = ""
                            IndexJOBBEAR(ii - 1) = ""
                            IndexJOBMemo(ii - 1) = ""
                        Next
                    End If
                    ' Argument order matters: the .Index text goes into the slot where
                    ' GetAlteration returns the index, and the .Name text into the slot where it
                    ' returns the editor.
                    nAllLay.SetAlteration(IndexINDEX, IndexPOS, IndexMemo, IndexDate, IndexNr, IndexJOBMemo, IndexFDate, IndexFBEAR, IndexJOB, IndexJOBDate, IndexJOBBEAR)
                    TMPText = iniTMP.WertLesen("SaveIndex", "CreationDate", "", 1024)
                    If Len(TMPText) >= 1 Then
                        TMPText = Right(TMPText, Len(TMPText) - 1)
                        ' A CreationDate that is present but not a valid date sets the current
                        ' time instead.
                        If IsDate(TMPText) Then nAllLay.CreationDate = CDate(TMPText) Else nAllLay.CreationDate = Now
                    End If
                    TMPText = iniTMP.WertLesen("SaveIndex", "Originator", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.Originator = Right(TMPText, Len(TMPText) - 1)
                End If
                If nLayoutWerte And SaveAllplanEigenAttribut Then
                    iniTMP.WertSchreiben("allcom", "Info", "erweiterte Attribute in Allplan speichern ... ")
                    ' Wert01..Wert<PRJDB> go to Value(0..), leaving out the slot that holds the size.
                    Dim PRJDatenBank As Long = 20
                    If IsNumeric(iniTMP.WertLesen("allcom", "PRJDB", "", 1024)) Then PRJDatenBank = CLng(iniTMP.WertLesen("allcom", "PRJDB", "", 1024))
                    Dim Size_w As Integer = -1
                    If IsNumeric(iniPRG.WertLesen("Allplan", "Size", "", 1024)) Then Size_w = CInt(iniPRG.WertLesen("Allplan", "Size", "", 1024))
                    For wert_n As Integer = 1 To PRJDatenBank
                        TMPText = iniTMP.WertLesen("SaveEigen", "Wert" & Format(wert_n, "00"), "", 1024)
                        ' The size slot is skipped here and written from the Size key below, and
                        ' only when it lies between 1 and 20.
                        If wert_n <> Size_w And Len(TMPText) >= 1 Then nAllLay.Value(wert_n - 1) = Right(TMPText, Len(TMPText) - 1)
                    Next
                    TMPText = iniTMP.WertLesen("SaveEigen", "Size", "", 1024)
                    If Size_w >= 1 And Size_w <= 20 And Len(TMPText) >= 1 Then nAllLay.Value(Size_w - 1) = Right(TMPText, Len(TMPText) - 1)
                    TMPText = iniTMP.WertLesen("SaveEigen", "Scale", "", 1024)
                    If Len(TMPText) >= 1 Then nAllLay.Scales = Right(TMPText, Len(TMPText) - 1)
                End If
                nAllLay.ApplyAttributes()
                nAllLay = Nothing
            End If
            ' Only rooms named csp-pv or syrora-pv (any case) supply an ID. The IDs of all such
            ' rooms are joined with commas, and then one AVA import file is written for all of
            ' them with the same values for every room.
            If Not nLayoutWerte And (SaveAllplanEigenAttribut Or SaveAllplanMakroAttribut) Then
                'erweiterte Attribute sichern
                iniTMP.WertSchreiben("allcom", "Info", "erweiterte Attribute in Allplan speichern ... ")
                nAllplanWert = iniTMP.WertLesen("allcom", "AllplanWert", "", 1024)
                nAllplanMerkmal = iniTMP.WertLesen("allcom", "AllplanMerkmal", "", 1024)
                nAllplanRoomID = iniTMP.WertLesen("allcom", "AllplanRoomID", "", 1024)
                Dim nAllplanRoomName As String = iniTMP.WertLesen("allcom", "AllplanRoomName", "", 1024)
                Dim nAllplanRoomFunktion As String = iniTMP.WertLesen("allcom", "AllplanRoomFunction", "", 1024)
                Dim nAllSQLff As String = ""
                Dim cadFilter As New NALLCOMSERVERLib.CadElementFilter
                Dim nAllDoc As NALLCOMSERVERLib.AllplDocument = nAllApp.ActiveDocument
                Dim nCadElements As NALLCOMSERVERLib.CadElements = New NALLCOMSERVERLib.CadElements
                cadFilter.SetFilterAllRooms()
                nCadElements = nAllDoc.Select(cadFilter)
                If nCadElements.Count > 0 Then
                    For Each nAllplanRoom As NALLCOMSERVERLib.Room In nCadElements
                        Dim nRaumName As String = AllplanRaumName(nAllplanRoom, "Name")
                        If LCase(nRaumName) = LCase("csp-pv") Or LCase(nRaumName) = LCase("syrora-pv") Then
                            For Each nattr As Object In nAllplanRoom.Attributes
                                Select Case LCase(nattr.Name)
                                    ' Only the first attribute whose name matches AllplanRoomID is
                                    ' taken for each room.
                                    Case LCase(nAllplanRoomID)
                                        If nAllSQLff = "" Then
                                            nAllSQLff = nattr.Value
                                        Else
                                            nAllSQLff = nAllSQLff & "," & nattr.Value
                                        End If
                                        Exit For
                                End Select
                            Next
                        End If
                    Next
                    If nAllSQLff <> "" Then
                        ' Two tab-separated lines are built in parallel: IndexEigen collects
                        ' attribute names for the header and IndexDoku the values for every room
                        ' line; each entry is added to both or to neither, so the columns stay
                        ' aligned.
                        Dim IndexEigen As String = vbTab, IndexDoku As String = vbTab
                        TMPText = iniTMP.WertLesen("SaveEigen", "Funktion", "", 1024)
                        If Len(TMPText) >= 1 Then
                            IndexEigen = IndexEigen & nAllplanRoomFunktion & vbTab
                            ' A stored value consisting only of the leading character becomes a
                            ' single space here, not an empty string.
                            If Len(TMPText) = 1 Then IndexDoku = IndexDoku & " " & vbTab Else IndexDoku = IndexDoku & Right(TMPText, Len(TMPText) - 1) & vbTab
                        End If
                        If SaveAllplanEigenAttribut Then
                            For i As Integer = 1 To 20
                                TMPText = iniTMP.WertLesen("SaveEigen", "Wert" & Format(i, "00"), "", 1024)
                                If Len(TMPText) >= 1 Then
                                    IndexEigen = IndexEigen & nAllplanWert & " " & Format(i, "00") & vbTab
                                    If Len(TMPText) = 1 Then IndexDoku = IndexDoku & " " & vbTab Else IndexDoku = IndexDoku & Right(TMPText, Len(TMPText) - 1) & vbTab
                                End If
                            Next
                            TMPText = iniTMP.WertLesen("SaveEigen", "Size", "", 1024)
                            If Len(TMPText) >= 1 Then
                                IndexEigen = IndexEigen & nAllplanMerkmal & " " & "01" & vbTab
                                If Len(TMPText) = 1 Then IndexDoku = IndexDoku & " " & vbTab Else IndexDoku = IndexDoku & Right(TMPText, Len(TMPText) - 1) & vbTab
                            End If
                            TMPText = iniTMP.WertLesen("SaveEigen", "Scale", "", 1024)
                            If Len(TMPText) >= 1 Then
                                IndexEigen = IndexEigen & nAllplanMerkmal & " " & "02" & vbTab
                                If Len(TMPText) = 1 Then IndexDoku = IndexDoku & " " & vbTab Else IndexDoku = IndexDoku & Right(TMPText, Len(TMPText) - 1) & vbTab
                            End If
                        End If
                        If SaveAllplanMakroAttribut Then
                            ' SaveDok supplies Merkmal06 to Merkmal20, mapped to <AllplanMerkmal>
                            ' 06 to 20; numbers 01 and 02 are already used by Size and Scale
                            ' above.
                            For i As Integer = 6 To 20
                                TMPText = iniTMP.WertLesen("SaveDok", "Merkmal" & Format(i, "00"), "", 1024)
                                If Len(TMPText) >= 1 Then
                                    IndexEigen = IndexEigen & nAllplanMerkmal & " " & Format(i, "00") & vbTab
                                    If Len(TMPText) = 1 Then IndexDoku = IndexDoku & " " & vbTab Else IndexDoku = IndexDoku & Right(TMPText, Len(TMPText) - 1) & vbTab
                                End If
                            Next
                        End If
                        ' Nothing is imported unless at least one column was added. Example: room
                        ' IDs 17 and 23, AllplanRoomID RID, AllplanWert PV and Wert03 stored as
                        ' _abc give the lines RID<tab>PV 03<tab>, 17<tab>abc<tab> and
                        ' 23<tab>abc<tab>.
                        If IndexEigen <> vbTab Then
                            If System.IO.File.Exists(avaDat) Then System.IO.File.Delete(avaDat)
                            SQLWrite(avaDat, nAllplanRoomID & IndexEigen)
                            For Each tmpAVA As String In Split(nAllSQLff, ",")
                                SQLWrite(avaDat, tmpAVA & IndexDoku)
                            Next
                            ' The whole file is handed to the AVA import of the active document.
                            nAllDoc.CadUtility.AVAImport(avaDat, 0)
                        End If
                    End If
                End If
                nCadElements = Nothing : nAllDoc = Nothing
                cadFilter = Nothing
            End If
            ' The label refresh runs only when some save part was enabled and [allcom] PlanRefresh
            ' is true; it executes the Allplan service Update_Label.
            If SaveAllplanPRJAttribut Or SaveAllplanPlanAttribut Or SaveAllplanIndexAttribut Or SaveAllplanEigenAttribut Or SaveAllplanMakroAttribut Then
                'Plan Update
                If LCase(iniTMP.WertLesen("allcom", "PlanRefresh", "", 1024)) = LCase("true") Then
                    Dim nAllServ As New NALLCOMSERVERLib.AllplService
                    nAllServ.Name = "Update_Label"
                    nAllServ.Execute()
                    nAllServ = Nothing
                End If
            End If
            nAllPro = Nothing
            nAllApp = Nothing
            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Same as V0, but the [SaveEigen] values Wert01..Wert&lt;PRJDB&gt;, Size and Scale go to the layout
    ''' itself, and no room is read.
    ''' </summary>
    Public Function AllplanPlanSpeichernV1() As Boolean
        Return AllplanPlanSpeichernV0(True)
    End Function
    ''' <summary>
    ''' Sets attributes through AVA import, keyed by RoomID values collected from smart symbol
    ''' instances: for each configuration i from 1 to Max, the keys i.MakroName, i.AttributeMakro
    ''' and i.AttributePV give a symbol name, the attribute to set and the text to put in it.
    ''' </summary>
    Public Function AllplanMakroSpeichern() As Boolean
        Try
            Dim nMax As Integer = 0
            Dim tmp As String
            Dim nAllplanRoomID As String = iniTMP.WertLesen("allcom", "AllplanRoomID", "", 1024)
            ' A missing or non-numeric Max returns False; Max 0 runs no configuration and returns
            ' True.
            tmp = Trim(iniTMP.WertLesen("allcom", "Max", "", 1024)) : If tmp = "" Or Not IsNumeric(tmp) Then Exit Function
            nMax = CInt(tmp)
            ' The arrays are used 1-based: index 0 exists but stays unused.
            Dim nMakroName(nMax) As String, nMakroAtt(nMax) As String, nMakroPV(nMax) As String
            Dim nMakroWert(nMax) As String
            For i As Integer = 1 To nMax
                nMakroName(i) = Trim(iniTMP.WertLesen("allcom", i & ".MakroName", "", 1024))
                nMakroAtt(i) = Trim(iniTMP.WertLesen("allcom", i & ".AttributeMakro", "", 1024))
                nMakroPV(i) = Trim(iniTMP.WertLesen("allcom", i & ".AttributePV", "", 1024))
                nMakroWert(i) = ""
            Next
            Dim nAllSQLff As String = ""
            Dim nAllApp As New NALLCOMSERVERLib.AllplApplication
            Dim nAllDoc As NALLCOMSERVERLib.AllplDocument = nAllApp.ActiveDocument
            Dim cadFilter As New NALLCOMSERVERLib.CadElementFilter
            cadFilter.SetFilterAllSmartSymbolInstances()
            Dim nCadElements As NALLCOMSERVERLib.CadElements = nAllDoc.Select(cadFilter)
            Dim smartSymbol As NALLCOMSERVERLib.SmartSymbolInstance
            If nCadElements.Count > 0 Then
                Dim nSMin As Integer = nCadElements.Count
                Dim i, j As Integer, nMakroNameIst As String
                For i = 1 To nSMin
                    smartSymbol = nCadElements.Item(i)
                    nMakroNameIst = smartSymbol.SmartSymbol.Name
                    ' Every configuration whose name equals the symbol's name, trimmed and
                    ' ignoring case, gets the symbol's ID, so duplicate names in the configuration
                    ' each collect the same IDs.
                    For j = 1 To UBound(nMakroName)
                        'Makronamen vergleich
                        If nMakroNameIst.Trim.ToLower = nMakroName(j).Trim.ToLower Then
                            For Each nattr As Object In smartSymbol.Attributes
                                Select Case LCase(nattr.Name)
                                    Case LCase(nAllplanRoomID)
                                        If nMakroWert(j) = "" Then
                                            nMakroWert(j) = nattr.Value
                                        Else
                                            nMakroWert(j) = nMakroWert(j) & "," & nattr.Value
                                        End If
                                        ' Only the first matching attribute of each symbol is
                                        ' used.
                                        Exit For
                                End Select
                            Next
                        End If
                    Next
                Next
            End If
            smartSymbol = Nothing : nCadElements = Nothing
            cadFilter = Nothing
            'Makrowerte eintragen
            For i As Integer = 1 To UBound(nMakroWert)
                If nMakroWert(i) <> "" Then
                    If System.IO.File.Exists(avaDat) Then System.IO.File.Delete(avaDat)
                    SQLWrite(avaDat, nAllplanRoomID & vbTab & nMakroAtt(i) & vbTab)
                    For Each tmpAVA As String In Split(nMakroWert(i), ",")
                        SQLWrite(avaDat, tmpAVA & vbTab & nMakroPV(i) & vbTab)
                    Next
                    nAllDoc.CadUtility.AVAImport(avaDat, 0)
                End If
            Next
            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Returns 1 after switching to the given layout, 0 when it is already active and -1 on any
    ''' exception; the COM references are released in Finally on every path.
    ''' </summary>
    Public Function AllplanChangeLayout(ByVal nLayoutNumber As Integer) As Integer
        AllplanChangeLayout = -1
        Dim nAllApp As NALLCOMSERVERLib.AllplApplication
        Dim nAllPro As NALLCOMSERVERLib.AllplProject
        Try
            nAllApp = New NALLCOMSERVERLib.AllplApplication
            nAllPro = nAllApp.ActiveProject
            If nAllPro.ActiveLayout.Number <> nLayoutNumber Then
                nAllPro.ChangeActiveLayout(nLayoutNumber)
                nAllApp.ApplyProject()
                nAllApp.ActiveDocument.ShowAll()
                AllplanChangeLayout = 1
            Else
                AllplanChangeLayout = 0
            End If
        Catch ex As Exception
            AllplanChangeLayout = -1
        Finally
            nAllPro = Nothing
            nAllApp = Nothing
        End Try
    End Function


End Module
