Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' 001 syroraallCOM. Each test makes the plan management folder (planverw.mdb,
''' planverw.ini, AddOn\DE2026.ini) with the exe in its allcom folder and the Allplan stand-in's
''' sample state beside it, a project folder and an exchange folder.
''' </summary>
Public Class AllCOMTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own folder tree and its own
    ''' copy of the sample state. The fields below are built from dir in declaration order.
    ''' </summary>
    Private ReadOnly dir As String = NewFolder()
    Private ReadOnly pv As String = Path.Combine(dir, "pv")
    ''' <summary>
    ''' The exe goes into pv/allcom, one level below the plan management folder that holds
    ''' planverw.mdb, planverw.ini and AddOn.
    ''' </summary>
    Private ReadOnly bin As String = Path.Combine(pv, "allcom")
    Private ReadOnly x As String = Path.Combine(dir, "x")
    Private ReadOnly prj As String = Path.Combine(dir, "prj")
    ''' <summary>
    ''' The state file sits in bin because the COM library's State module looks for Allplan.xml
    ''' beside its own assembly. The tests read it back to see what the exe saved.
    ''' </summary>
    Private ReadOnly state As String = Path.Combine(bin, "Allplan.xml")

    Public Sub New()
        CopyBuild("001_syroraallCOM", bin)
        ' Copied rather than opened in place, so what a test saves never reaches the sample file.
        File.Copy(Path.Combine(Root(), "stubs", "NALLCOMSERVERLib", "Allplan.xml"), state)
        Directory.CreateDirectory(Path.Combine(pv, "AddOn"))
        Directory.CreateDirectory(x)
        Directory.CreateDirectory(prj)
        ' Both .mdb files are empty; the tests only need them to exist. Deleting planverw.mdb is
        ' how the first test makes the exe stop.
        File.WriteAllText(Path.Combine(pv, "planverw.mdb"), "")
        File.WriteAllText(Path.Combine(prj, "plan.mdb"), "")
        ' [Index] gives the labels A and B for revisions 1 and 2. Size=3 names the free layout
        ' value that carries the paper size, so the PRJTyp=1 tests read the third value as [Size]
        ' and skip Wert03.
        Write(Path.Combine(pv, "planverw.ini"), "[Version]|RaumArea=true|[Index]|1=A|2=B|[Allplan]|Size=3")
        ' These sections turn the layout's display mode and type codes into the names the read
        ' tests expect, Farbe and Ausfuehrung.
        Write(Path.Combine(pv, "AddOn", "DE2026.ini"), "[PlanDisplaymodeRead]|1=Farbe|[PlanTypeRead]|2=Ausfuehrung")
    End Sub

    ''' <summary>Writes an INI file; "|" stands for a line end.</summary>
    Private Sub Write(file As String, text As String)
        ' Each "|" becomes CRLF and one more CRLF ends the file, so no value written this way can
        ' contain "|" itself.
        IO.File.WriteAllText(file, text.Replace("|", vbCrLf) & vbCrLf)
    End Sub

    ''' <summary>The reading task, on the project folder.</summary>
    Private Const Lesen As String = "[allcom]|ToDo=AllplanPlanLesen|Language=DE|Version=2026|PRJpfad={0}"

    ''' <summary>Runs the task that allcom.ini ({0}: the project folder) gives on the exchange folder; returns allcom.ini afterwards.</summary>
    Private Function Task(ini As String) As String
        ' {0} becomes the project folder; task strings without a placeholder pass through
        ' unchanged.
        Write(Path.Combine(x, "allcom.ini"), String.Format(ini, prj))
        ' The folder is quoted so that it reaches the exe as one argument. Start returns the exit
        ' code, which other tests check.
        Start(Path.Combine(bin, "syroraallCOM.exe"), """" & x & """")
        ' The exe writes its answer (result, Path, Info and sections) into the same allcom.ini it
        ' read, so this text holds both the task and the answer.
        Return File.ReadAllText(Path.Combine(x, "allcom.ini"))
    End Function

    Private Function Sql() As String()
        ' Normally one SQL statement per line; the Begrenzung test checks a one-line form.
        Return File.ReadAllLines(Path.Combine(x, "allcom.sql"))
    End Function

    Private Function Layout(number As Integer) As XElement
        ' Loads the state file from disk again, so it shows what the exe saved, and finds the
        ' layout by its Number attribute.
        Return XDocument.Load(state).Root.Element("Project").Elements("Layout").First(Function(l) l.@Number = CStr(number))
    End Function

    <Fact>
    Public Sub UnknownTaskIsFalseAndMissingFoldersEndWithAMessage()
        Dim ini As String = Task("[allcom]|ToDo=Unbekannt")
        Assert.Contains("result=false", ini)
        Assert.Contains("Path=" & Path.Combine(bin, "syroraallCOM.exe"), ini)

        File.Delete(Path.Combine(pv, "planverw.mdb"))
        ' The task is written directly here, so a missing result proves that the exe left
        ' allcom.ini untouched when it ended with exit code 1.
        Write(Path.Combine(x, "allcom.ini"), "[allcom]|ToDo=AllplanBereit")
        Assert.Equal(1, Start(Path.Combine(bin, "syroraallCOM.exe"), x))
        Assert.DoesNotContain("result", File.ReadAllText(Path.Combine(x, "allcom.ini")))

        File.WriteAllText(Path.Combine(pv, "planverw.mdb"), "")
        File.Delete(Path.Combine(bin, "syroraallCOM.pdb"))
        ' With no exchange folder argument at all, the exe again ends with 1 and allcom.ini in x
        ' keeps the task text.
        Assert.Equal(1, Start(Path.Combine(bin, "syroraallCOM.exe"), "", New Dictionary(Of String, String) From {{"TMPDIR", NewFolder()}}))
        Assert.DoesNotContain("result", File.ReadAllText(Path.Combine(x, "allcom.ini")))
    End Sub

    <Fact>
    Public Sub AllplanBereitTellsWhetherAllplanRuns()
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanBereit"))
        ' Without the state file the library's Load throws, and the exe reports that as
        ' result=false.
        File.Delete(state)
        Assert.Contains("result=false", Task("[allcom]|ToDo=AllplanBereit"))
    End Sub

    <Fact>
    Public Sub AllplanSpracheListsTheAttributeTypes()
        Dim ini As String = Task("[allcom]|ToDo=AllplanSprache")
        Assert.Contains("result=true", ini)
        Assert.Contains("Info=67", ini)
        ' One ProjectID=Name line for each attribute type of the sample project, in the order they
        ' appear there.
        Assert.Contains("[Language]" & vbCrLf & "Project507=Bauherr" & vbCrLf & "Project508=Bauort", ini)
    End Sub

    <Fact>
    Public Sub PlanLesenV0WritesIndexRowsAndThePlanWithRoomValues()
        ' IndexZeichen=3 cuts a 3-character prefix off each memo; the next test but five shows the
        ' rule. Because AllplanWert and AllplanMerkmal are given, the Wert and Merkmal columns
        ' come from the rooms' attributes.
        Assert.Contains("result=true", Task(Lesen & "|IndexZeichen=3|AllplanExtend=true|AllplanWert=PV Wert|AllplanMerkmal=PV Merkmal"))
        Assert.Equal({"DELETE FROM [Index] where [Nr] = 1",
                      "INSERT INTO [Index] ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(1,0,#01-05-2026#,'planer')",
                      "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(1,1,'A',#02-10-2026#,'planer','Erste Fassung')",
                      "INSERT INTO [Index] ([Nr],[Index_Nr],[Index],[Datum],[Bearbeiter],[Bemerkung]) VALUES(1,2,'B',#03-15-2026#,'zeichner','Fenster geändert')",
                      "UPDATE [Plan] set [Name]='Grundriss EG',[Bezeichnung]='Erdgeschoss',[Gliederung]='A-01',[Index]='b',[Darstellung]='Farbe',[Typ]='Ausfuehrung'," &
                      "[Freigabe_Datum]=#02-01-2026#,[Freigabe_Name]='pruefer',[Iindex_Nr]=2,[Iindex]='B',[Idatum]=#03-15-2026#,[IBearbeiter]='zeichner',[IBemerkung]='Fenster geändert'," &
                      "[Merkmal03]='0.500',[Wert01]='Raumwert eins',[Wert02]='Raumwert zwei',[Size]='A0',[Scale]='1:100' where Nr =1"}, Sql())
    End Sub

    <Fact>
    Public Sub PlanLesenV1TakesFreeValuesScaleAndSizeFromTheLayout()
        ' With PRJTyp=1 the Wert columns come from the layout's free values instead of the rooms,
        ' and the value that Size=3 names becomes [Size] instead of Wert03.
        Assert.Contains("result=true", Task(Lesen & "|PRJTyp=1|PRJDB=5|AllplanExtend=true|AllplanWert=PV Wert"))
        Dim update As String = Sql().Last()
        Assert.Contains("[Typ]='Ausfuehrung',[Wert01]='Wert eins',[Wert02]='Wert zwei',[Wert04]='',[Wert05]='',[Scale]='1:100',[Size]='A1',[Freigabe_Datum]=", update)
        Assert.DoesNotContain("Raumwert", update)
    End Sub

    <Fact>
    Public Sub IstPlanAktuellOnlyForTheActiveLayout()
        ' Only layout 1 is active in the sample state, so Nr=1 is current and Nr=2 is not.
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanIstPlanAktuell|Nr=1"))
        Assert.Contains("result=false", Task("[allcom]|ToDo=AllplanIstPlanAktuell|Nr=2"))
    End Sub

    <Fact>
    Public Sub PlanWechselMakesTheLayoutActive()
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanPlanWechsel|Nr=1"))
        ' ChangeActiveLayout clears Active on every other layout, so after the switch to 2, layout
        ' 1 has no Active attribute at all.
        Assert.Equal("true", Layout(1).@Active)
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanPlanWechsel|Nr=2"))
        Assert.Equal("true", Layout(2).@Active)
        Assert.Null(Layout(1).@Active)
    End Sub

    <Fact>
    Public Sub PrjAufrufWritesTheActiveProject()
        Dim ini As String = Task("[allcom]|ToDo=AllplanPrjAufruf")
        Assert.Contains("result=true", ini)
        Assert.Contains("[Projekt]" & vbCrLf & "Name=Musterhaus" & vbCrLf & "Path=/projects/Musterhaus" & vbCrLf & "Owner=planer", ini)
    End Sub

    <Fact>
    Public Sub IndexLabelsComeFromTheProjectAndOnlyLongerMemosAreCut()
        ' prj=true in the project's own PlanVerw.ini makes its labels P1 and P2 replace A and B.
        Write(Path.Combine(prj, "PlanVerw.ini"), "[Index]|prj=true|1=P1|2=P2")
        ' A memo longer than IndexZeichen loses its first IndexZeichen characters. With 16, the
        ' 16-character AB-Erste Fassung stays whole, while the 19-character second memo keeps only
        ' its last 3, ert.
        Task(Lesen & "|IndexZeichen=16")
        Assert.Contains("VALUES(1,1,'P1',#02-10-2026#,'planer','AB-Erste Fassung')", Sql()(2))
        Assert.Contains("VALUES(1,2,'P2',#03-15-2026#,'zeichner','ert')", Sql()(3))
    End Sub

    <Fact>
    Public Sub BegrenzungWithoutIndexZeichenWritesTheOneLineForm()
        Write(Path.Combine(prj, "PlanVerw.ini"), "[Index]|Begrenzung=5")
        Task(Lesen & "|IndexZeichen=0")
        ' The first line joins with "|" an empty field, the plan number, the insert of row 0, a
        ' plan update and an index update. The usual plan update follows on the next line.
        Assert.Equal("|1|INSERT INTO Index ([Nr],[Index_Nr],[Datum],[Bearbeiter]) VALUES(1,0,#01-05-2026#,'planer')|UPDATE [Plan] set [Iindex_Nr]=0,[Iindex]='',[Idatum]=#01-05-2026#,[IBearbeiter]='planer',[IBemerkung]='' where Nr =1|Update Index set Datum=#01-05-2026#,Bearbeiter='planer' where Nr = 1 and Index_Nr=0", Sql()(0))
        Assert.StartsWith("UPDATE [Plan]", Sql()(1))
    End Sub

    <Fact>
    Public Sub QuotesAreDoubledInValuesAndDroppedFromMemos()
        Dim doc As XDocument = XDocument.Load(state)
        Dim l As XElement = doc.Root.Element("Project").Element("Layout")
        ' A quote in a plan name is doubled for the SQL literal; a quote in a revision memo is
        ' removed.
        l.@Name = "Plan 'A'"
        l.Element("Alteration").@Memo = "AB-O'Neil"
        doc.Save(state)
        Task(Lesen)
        Assert.Contains(",'AB-ONeil')", Sql()(2))
        Assert.StartsWith("UPDATE [Plan] set [Name]='Plan ''A'''", Sql().Last())
    End Sub

    Private Function AvaImports() As String()
        Return XDocument.Load(state).Root.Elements("AVAImport").Select(Function(e) e.Value).ToArray()
    End Function

    <Fact>
    Public Sub PlanSpeichernV0SavesProjectPlanIndexAndRoomValues()
        ' An old exchange file with a row for ID 999. The import checked below holds only the
        ' rewritten header and the row for room 101.
        File.WriteAllText(Path.Combine(x, "allcom.xac"), "PV ID" & vbTab & "PV Wert 01" & vbTab & vbLf & "999" & vbTab & "alt" & vbTab & vbLf)
        ' Every saved value starts with an underscore, which the exe drops. The service run is
        ' recorded in the state as Update_Label.
        Dim ini As String = Task("[allcom]|ToDo=AllplanPlanSpeichern|AllplanWert=PV Wert|AllplanMerkmal=PV Merkmal|AllplanRoomID=PV ID|PlanRefresh=true" &
                                 "|[SavePrj]|SavePrj=true|Bauherr=_Neuer Bauherr" &
                                 "|[SavePlan]|SavePlan=true|Name=_Neuer Plan|SetChecked_Name=_frei|SetChecked_Date=_2026-04-01" &
                                 "|[SaveIndex]|SaveIndex=true|Anzahl=2|1.Index=_c|1.Name=_ed1|1.Datum=_2026-04-02|1.Memo=_m1|2.Index=_d|2.Name=_ed2|2.Datum=_2026-04-03|2.Memo=_m2" &
                                 "|[SaveEigen]|SaveEigen=true|Wert01=_X|Scale=_1:20|[SaveDok]|SaveDok=true|Merkmal06=_D6")
        Assert.Contains("result=true", ini)
        Dim doc As XDocument = XDocument.Load(state)
        ' Only the first project attribute changes; the second keeps its sample value.
        Assert.Equal({"Neuer Bauherr", "Musterstadt"}, doc.Root.Element("Project").Elements("Attribute").Select(Function(a) a.@Value))
        Dim l As XElement = Layout(1)
        Assert.Equal({"Neuer Plan", "Erdgeschoss", "frei", "2026-04-01T00:00:00"}, {l.@Name, l.@Label, l.@CheckedName, l.@CheckedDate})
        ' Anzahl=2 replaces the whole history. Revision dates are stored with an 18:00 time, while
        ' the release date keeps midnight.
        Assert.Equal({"c|m1|2026-04-02T18:00:00|ed1", "d|m2|2026-04-03T18:00:00|ed2"}, l.Elements("Alteration").Select(Function(a) a.@Index & "|" & a.@Memo & "|" & a.@Date & "|" & a.@Editor))
        ' In this mode Scale is saved as the room attribute Merkmal 02 and Merkmal06 as Merkmal
        ' 06, so the header grows beyond the old file's two columns.
        Assert.Equal({"PV ID" & vbTab & "PV Wert 01" & vbTab & "PV Merkmal 02" & vbTab & "PV Merkmal 06" & vbTab & vbLf & "101" & vbTab & "X" & vbTab & "1:20" & vbTab & "D6" & vbTab & vbLf}, AvaImports())
        Assert.Equal("Update_Label", doc.Root.Element("Executed").Value)
    End Sub

    <Fact>
    Public Sub PlanSpeichernV1SavesValuesSizeAndScaleInTheLayout()
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanPlanSpeichern|PRJTyp=1|[SaveEigen]|SaveEigen=true|Wert01=_A|Wert02=_B|Wert03=_nicht|Size=_A3|Scale=_1:50"))
        ' Wert03 is not kept: the third free value holds Size, because planverw.ini names value 3
        ' for it.
        Assert.Equal({"A", "B", "A3"}, Layout(1).Elements("Value").Select(Function(v) v.Value))
        Assert.Equal("1:50", Layout(1).@Scales)
        ' With PRJTyp=1 nothing goes through an exchange file.
        Assert.False(File.Exists(Path.Combine(x, "allcom.xac")))
        ' Reading back with PRJTyp=1 shows the saved values and the size in the plan update.
        Assert.Contains("result=true", Task(Lesen & "|PRJTyp=1"))
        Assert.Contains("[Wert01]='A',[Wert02]='B',[Wert04]='',", Sql().Last())
        Assert.Contains("[Scale]='1:50',[Size]='A3'", Sql().Last())
    End Sub

    <Fact>
    Public Sub MakroSpeichernImportsTheSymbolIDsOfEachEntry()
        ' Max=2 makes the exe read two numbered entries. Each entry yields one import with its
        ' symbols' IDs, and Plankopf matches two instances.
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanMakroSpeichern|AllplanRoomID=PV ID|Max=2|1.MakroName=Plankopf|1.AttributeMakro=PV Makro|1.AttributePV=K1|2.MakroName=Nordpfeil|2.AttributeMakro=PV Nord|2.AttributePV=N1"))
        Assert.Equal({"PV ID" & vbTab & "PV Makro" & vbTab & vbLf & "201" & vbTab & "K1" & vbTab & vbLf & "202" & vbTab & "K1" & vbTab & vbLf,
                      "PV ID" & vbTab & "PV Nord" & vbTab & vbLf & "203" & vbTab & "N1" & vbTab & vbLf}, AvaImports())
        ' Without Max the task fails.
        Assert.Contains("result=false", Task("[allcom]|ToDo=AllplanMakroSpeichern|AllplanRoomID=PV ID|1.MakroName=Plankopf"))
    End Sub

    <Fact>
    Public Sub SavedValuesDropTheirFirstCharacterAndAnEmptyHistoryClearsIt()
        ' Label=_ leaves an empty label once the underscore is dropped, and Anzahl=0 removes every
        ' revision. No value section is given, so nothing is imported.
        Assert.Contains("result=true", Task("[allcom]|ToDo=AllplanPlanSpeichern|[SavePlan]|SavePlan=true|Label=_|[SaveIndex]|SaveIndex=true|Anzahl=0"))
        Assert.Equal({"Grundriss EG", ""}, {Layout(1).@Name, Layout(1).@Label})
        Assert.Empty(Layout(1).Elements("Alteration"))
        Assert.Empty(AvaImports())
    End Sub

End Class
