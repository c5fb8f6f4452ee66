' Stand-in for Allplan's COM server (type library NALLCOMSERVERLib) on machines without Allplan, a
' CAD system that is not rebuilt here. It holds only the classes and members that 001 calls. Its
' state is one open project in Allplan.xml beside this DLL (a sample lies beside its source):
' without that file Allplan is not running. What the code sets is saved back to the file by the
' Apply* and ChangeActiveLayout calls; AVAImport appends the imported file's lines to it, and
' AllplService.Execute the service's name.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Linq

Friend Module State
	Friend ReadOnly FileName As String = Path.Combine(Path.GetDirectoryName(GetType(State).Assembly.Location), "Allplan.xml")

	Function Load() As XDocument
		If Not File.Exists(FileName) Then Throw New COMException("Allplan is not running", &H800401E3)
		Return XDocument.Load(FileName)
	End Function

	''' <summary>Adds the element to the file as it is now.</summary>
	Sub Append(e As XElement)
		Dim doc As XDocument = Load()
		doc.Root.Add(e)
		doc.Save(FileName)
	End Sub

	Function Text(e As XElement, name As String) As String
		Return If(e.Attribute(name)?.Value, "")
	End Function

	''' <summary>A date attribute; a missing one is the zero date.</summary>
	Function Day(e As XElement, name As String) As Date
		If Text(e, name) = "" Then Return Date.MinValue
		Return XmlConvert.ToDateTime(Text(e, name), XmlDateTimeSerializationMode.Unspecified)
	End Function

	''' <summary>Dates are kept as xs:dateTime, the zero date as "".</summary>
	Function Kept(v As Object) As String
		If TypeOf v Is Date Then Return If(CDate(v) = Date.MinValue, "", XmlConvert.ToString(CDate(v), XmlDateTimeSerializationMode.Unspecified))
		Return CStr(v)
	End Function
End Module

Public Class AllplApplication
	Friend ReadOnly Doc As XDocument = State.Load()

	Public ReadOnly Property ActiveProject As AllplProject
		Get
			Return New AllplProject(Me, Doc.Root.Element("Project"))
		End Get
	End Property

	Public ReadOnly Property ActiveDocument As AllplDocument
		Get
			Return New AllplDocument(Me)
		End Get
	End Property

	Public Sub ApplyProject()
		Doc.Save(State.FileName)
	End Sub
End Class

Public Class AllplProject
	Private ReadOnly App As AllplApplication
	Private ReadOnly E As XElement

	Friend Sub New(app As AllplApplication, e As XElement)
		Me.App = app
		Me.E = e
	End Sub

	Public ReadOnly Property Name As String
		Get
			Return Text(E, "Name")
		End Get
	End Property

	Public ReadOnly Property Path As String
		Get
			Return Text(E, "Path")
		End Get
	End Property

	Public ReadOnly Property Owner As String
		Get
			Return Text(E, "Owner")
		End Get
	End Property

	Public ReadOnly Property AttributeTypes As AttributeTypes
		Get
			Return New AttributeTypes With {.List = E.Elements("AttributeType").ToList()}
		End Get
	End Property

	''' <summary>A 2 x n array: row 0 the names, row 1 the values of the project attributes.</summary>
	Public Property Attributes As Object
		Get
			Dim list As List(Of XElement) = E.Elements("Attribute").ToList()
			Dim a(1, list.Count - 1) As Object
			For d As Integer = 0 To list.Count - 1
				a(0, d) = Text(list(d), "Name")
				a(1, d) = Text(list(d), "Value")
			Next
			Return a
		End Get
		Set(value As Object)
			For d As Integer = 0 To UBound(value, 2)
				Dim n As String = CStr(value(0, d))
				Dim x As XElement = E.Elements("Attribute").FirstOrDefault(Function(a) Text(a, "Name") = n)
				If x Is Nothing Then
					x = New XElement("Attribute", New XAttribute("Name", n))
					E.Add(x)
				End If
				x.SetAttributeValue("Value", CStr(value(1, d)))
			Next
		End Set
	End Property

	Public Sub ApplyAttributes()
		App.ApplyProject()
	End Sub

	Public ReadOnly Property ActiveLayout As AllplLayout
		Get
			Return New AllplLayout(App, E.Elements("Layout").First(Function(l) Text(l, "Active") = "true"))
		End Get
	End Property

	Public Sub ChangeActiveLayout(number As Integer)
		Dim target As XElement = E.Elements("Layout").FirstOrDefault(Function(l) Text(l, "Number") = CStr(number))
		If target Is Nothing Then Throw New COMException("No layout " & number, &H80070057)
		For Each l As XElement In E.Elements("Layout")
			l.SetAttributeValue("Active", If(l Is target, "true", Nothing))
		Next
		App.ApplyProject()
	End Sub
End Class

Public Class AttributeTypes
	Friend List As List(Of XElement)

	Public ReadOnly Property Count As Integer
		Get
			Return List.Count
		End Get
	End Property

	Public ReadOnly Property Item(i As Integer) As AttributeType
		Get
			Return New AttributeType With {.ID = CInt(Text(List(i - 1), "ID")), .Name = Text(List(i - 1), "Name")}
		End Get
	End Property
End Class

Public Class AttributeType
	Public Property ID As Integer
	Public Property Name As String
End Class

Public Class AllplLayout
	Private Const OLE_E_ENUM_NOMORE As Integer = &H80040002
	''' <summary>The fields of a revision, in the order of GetAlteration and SetAlteration.</summary>
	Private Shared ReadOnly Fields As String() = {"Nr", "Index", "Memo", "Date", "Editor", "JobMemo", "ReleaseDate", "ReleaseEditor", "JobName", "JobDate", "JobEditor"}
	Private ReadOnly App As AllplApplication
	Private ReadOnly E As XElement

	Friend Sub New(app As AllplApplication, e As XElement)
		Me.App = app
		Me.E = e
	End Sub

	Private Property Field(name As String) As String
		Get
			Return Text(E, name)
		End Get
		Set(value As String)
			E.SetAttributeValue(name, value)
		End Set
	End Property

	Public ReadOnly Property Number As Integer
		Get
			Return CInt(Field("Number"))
		End Get
	End Property

	Public Property Name As String
		Get
			Return Field("Name")
		End Get
		Set(value As String)
			Field("Name") = value
		End Set
	End Property

	Public Property Label As String
		Get
			Return Field("Label")
		End Get
		Set(value As String)
			Field("Label") = value
		End Set
	End Property

	Public Property HierarchyCode As String
		Get
			Return Field("HierarchyCode")
		End Get
		Set(value As String)
			Field("HierarchyCode") = value
		End Set
	End Property

	Public Property RevIndex As String
		Get
			Return Field("RevIndex")
		End Get
		Set(value As String)
			Field("RevIndex") = value
		End Set
	End Property

	Public Property DisplayMode As String
		Get
			Return Field("DisplayMode")
		End Get
		Set(value As String)
			Field("DisplayMode") = value
		End Set
	End Property

	Public Property [Type] As String
		Get
			Return Field("Type")
		End Get
		Set(value As String)
			Field("Type") = value
		End Set
	End Property

	Public Property Scales As String
		Get
			Return Field("Scales")
		End Get
		Set(value As String)
			Field("Scales") = value
		End Set
	End Property

	Public Property Originator As String
		Get
			Return Field("Originator")
		End Get
		Set(value As String)
			Field("Originator") = value
		End Set
	End Property

	Public Property CreationDate As Date
		Get
			Return Day(E, "CreationDate")
		End Get
		Set(value As Date)
			Field("CreationDate") = Kept(value)
		End Set
	End Property

	''' <summary>Free value index (from 0); reading past the values the layout holds fails with OLE_E_ENUM_NOMORE.</summary>
	Public Property Value(index As Integer) As String
		Get
			If index < 0 OrElse index >= E.Elements("Value").Count() Then Throw New COMException("No free value " & (index + 1), OLE_E_ENUM_NOMORE)
			Return E.Elements("Value")(index).Value
		End Get
		Set(value As String)
			Do While E.Elements("Value").Count() <= index
				E.Add(New XElement("Value", ""))
			Loop
			E.Elements("Value")(index).Value = value
		End Set
	End Property

	''' <summary>The release: date and name.</summary>
	Public Sub GetChecked(ByRef checkedDate As Date, ByRef checkedName As String)
		checkedDate = Day(E, "CheckedDate")
		checkedName = Field("CheckedName")
	End Sub

	Public Sub SetChecked(checkedDate As Date, checkedName As String)
		Field("CheckedDate") = Kept(checkedDate)
		Field("CheckedName") = checkedName
	End Sub

	''' <summary>The revision history as eleven arrays, one a field, in the order of Fields.</summary>
	Public Sub GetAlteration(ByRef nr As Object, ByRef index As Object, ByRef memo As Object, ByRef datum As Object, ByRef editor As Object, ByRef jobMemo As Object, ByRef releaseDate As Object, ByRef releaseEditor As Object, ByRef jobName As Object, ByRef jobDate As Object, ByRef jobEditor As Object)
		Dim list As List(Of XElement) = E.Elements("Alteration").ToList()
		Dim strings = Function(f As String) list.Select(Function(x) Text(x, f)).ToArray()
		Dim dates = Function(f As String) list.Select(Function(x) Day(x, f)).ToArray()
		nr = list.Select(Function(x) CInt(Text(x, "Nr"))).ToArray()
		index = strings("Index") : memo = strings("Memo") : datum = dates("Date") : editor = strings("Editor")
		jobMemo = strings("JobMemo") : releaseDate = dates("ReleaseDate") : releaseEditor = strings("ReleaseEditor")
		jobName = strings("JobName") : jobDate = dates("JobDate") : jobEditor = strings("JobEditor")
	End Sub

	''' <summary>Replaces the revision history by the eleven arrays, in the order of Fields.</summary>
	Public Sub SetAlteration(nr As Object, index As Object, memo As Object, datum As Object, editor As Object, jobMemo As Object, releaseDate As Object, releaseEditor As Object, jobName As Object, jobDate As Object, jobEditor As Object)
		Dim arrays As Object() = {nr, index, memo, datum, editor, jobMemo, releaseDate, releaseEditor, jobName, jobDate, jobEditor}
		E.Elements("Alteration").Remove()
		For i As Integer = 0 To UBound(nr)
			Dim row As Integer = i
			E.Add(New XElement("Alteration", Enumerable.Range(0, Fields.Length).Select(Function(k) New XAttribute(Fields(k), Kept(arrays(k)(row))))))
		Next
	End Sub

	''' <summary>Width and height of the paper, in mm.</summary>
	Public Sub PaperSize(ByRef x As Double, ByRef y As Double)
		x = Val(Field("PaperWidth"))
		y = Val(Field("PaperHeight"))
	End Sub

	Public Sub ApplyAttributes()
		App.ApplyProject()
	End Sub
End Class

Public Class AllplDocument
	Private ReadOnly App As AllplApplication

	Friend Sub New(app As AllplApplication)
		Me.App = app
	End Sub

	Public ReadOnly Property CadUtility As New CadUtility

	''' <summary>Shows the whole drawing; the stand-in has no view, so nothing changes.</summary>
	Public Sub ShowAll()
	End Sub

	''' <summary>The rooms or smart symbols of the document, as the filter asks.</summary>
	Public Function [Select](filter As CadElementFilter) As CadElements
		Dim found As New CadElements
		For Each x As XElement In App.Doc.Root.Elements(filter.Kind)
			If filter.Kind = "Room" Then found.List.Add(New Room With {.E = x}) Else found.List.Add(New SmartSymbolInstance With {.E = x})
		Next
		Return found
	End Function
End Class

Public Class CadUtility
	''' <summary>Appends the file's lines to the state file.</summary>
	Public Sub AVAImport(fileName As String, mode As Integer)
		State.Append(New XElement("AVAImport", New XAttribute("Mode", mode), File.ReadAllText(fileName)))
	End Sub
End Class

Public Class CadElementFilter
	Friend Kind As String = ""

	Public Sub SetFilterAllRooms()
		Kind = "Room"
	End Sub

	Public Sub SetFilterAllSmartSymbolInstances()
		Kind = "SmartSymbol"
	End Sub
End Class

Public Class CadElements
	Implements IEnumerable
	Friend ReadOnly List As New List(Of Object)

	Public ReadOnly Property Count As Integer
		Get
			Return List.Count
		End Get
	End Property

	Public ReadOnly Property Item(i As Integer) As Object
		Get
			Return List(i - 1)
		End Get
	End Property

	Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
		Return List.GetEnumerator()
	End Function
End Class

''' <summary>A room or smart symbol of the document, with its attributes.</summary>
Public Class CadElement
	Friend E As XElement

	Public ReadOnly Property Attributes As List(Of ElementAttribute)
		Get
			Return E.Elements("Attribute").Select(Function(a) New ElementAttribute With {.Name = Text(a, "Name"), .Value = Text(a, "Value")}).ToList()
		End Get
	End Property
End Class

Public Class Room
	Inherits CadElement

	Public ReadOnly Property Name As String
		Get
			Return Text(E, "Name")
		End Get
	End Property

	Public ReadOnly Property [Function] As String
		Get
			Return Text(E, "Function")
		End Get
	End Property
End Class

Public Class SmartSymbolInstance
	Inherits CadElement

	Public ReadOnly Property SmartSymbol As SmartSymbol
		Get
			Return New SmartSymbol With {.Name = Text(E, "Name")}
		End Get
	End Property
End Class

Public Class SmartSymbol
	Public Property Name As String
End Class

Public Class ElementAttribute
	Public Property Name As String
	Public Property Value As String
End Class

Public Class AllplService
	Public Property Name As String

	''' <summary>Records the service's name in the state file.</summary>
	Public Sub Execute()
		State.Append(New XElement("Executed", Name))
	End Sub
End Class
