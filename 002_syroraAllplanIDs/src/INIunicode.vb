Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Class INIunicode
	Private m_Pfad As String
	''' <summary>
	''' True only after the current path has been checked or converted by convertANSI2UNICODE; every
	''' change of Pfad resets it so a new file is checked again.
	''' </summary>
	Private m_isUnicode As Boolean = False

	Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW"  _
			  (ByVal lpApplicationName As String, ByVal lpSchlüsselName As String, ByVal lpDefault As String,  _
			  ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

	Private Declare Unicode Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionW"  _
			  (ByVal Section As String, ByVal sReturnedString As String, ByVal lSize As Integer,  _
			  ByVal FileName As String) As Integer

	Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW"  _
		  (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String,  _
		  ByVal lpFileName As String) As Integer

	''' <summary>
	''' Same entry point as WritePrivateProfileStringW, but key and value go as Integer 0, i.e. null
	''' pointers, which makes the API remove the whole section.
	''' </summary>
	Private Declare Unicode Function DeletePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileStringW"  _
		  (ByVal Section As String, ByVal NoKey As Integer, ByVal NoSetting As Integer, _
		   ByVal FileName As String) As Integer

	Public Sub New(Pfad_der_ini As String)
		MyBase.New()
		Pfad = Pfad_der_ini
		m_isUnicode = False
	End Sub

	Public Property Pfad As String
		Get
			Return m_Pfad
		End Get
		Set(value As String)
			m_Pfad = value
			m_isUnicode = False
		End Set
	End Property


	''' <summary>
	''' Wert aus der INI lesen.
	''' </summary>
	''' <param name="Sektion">Sektion der INI-Datei, die den Parameter enthält.</param>
	''' <param name="Schlüssel">Parametername oder Bezeichnung.</param>
	''' <param name="Standardwert">Optionaler Standardwert, der zurückgegeben wird, wenn der Wert nicht gelesen werden kann.</param>
	''' <param name="BufferSize">Optionale Puffergröße (Standard = 1024).</param>
	''' <returns>Der Wert aus der INI-Datei oder der Standardwert, wenn der Wert nicht gefunden wird.</returns>
	Public Function WertLesen(Sektion As String, Schlüssel As String, Optional Standardwert As String = "", Optional BufferSize As Integer = 1024) As String
		On Error Resume Next

		'Vorbelegung Rückgabewert 
		WertLesen = Standardwert

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'prüfen, ob Datei existiert
		If File.Exists(m_Pfad) = False Then Exit Function

		'Inifile lesen
		Dim Buffer As String = Space(BufferSize)
		' The API copies at most BufferSize - 1 characters; longer values come back cut off.
		Dim CharsCopied As Integer = GetPrivateProfileString(Sektion, Schlüssel, Standardwert, Buffer, BufferSize, m_Pfad)

		'Wert zurück geben
		WertLesen = Left(Buffer, CharsCopied)

		'der der Rückgabewert = "" dann nimm die Vorgabe
		If WertLesen = "" Then
			' A key with an empty value also yields Standardwert.
			WertLesen = Standardwert
		End If

	End Function


	''' <summary>
	''' Wert aus der INI schreiben.
	''' </summary>
	''' <param name="Sektion">Section oder Bereich in die INI, in die geschrieben werden soll.</param>
	''' <param name="Schlüssel">Name bzw. Bezeichnung des Parameters.</param>
	''' <param name="Wert">Zu schreibender Wert.</param>
	''' <returns>True, wenn der Wert erfolgreich geschrieben wurde.</returns>
	Public Function WertSchreiben(Sektion As String,
		 Schlüssel As String, Wert As String) As Boolean

		On Error Resume Next

		'Vorbelegung Rückgabewert
		WertSchreiben = False

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		' Conversion runs before the API opens the file, and a missing file is first created as an
		' empty UTF-16 file.
		If m_isUnicode = False Then convertANSI2UNICODE()

		'Inifile beschreiben
		WertSchreiben = (WritePrivateProfileString(Sektion, Schlüssel, Wert, m_Pfad) <> 0)

	End Function

	''' <summary>
	''' Löscht den angegebenen Schlüssel aus der INI-Datei.
	''' </summary>
	''' <param name="Sektion">Sektion der INI-Datei, die den Parameter enthält.</param>
	''' <param name="Schlüssel">Name des zu löschenden Parameters.</param>
	''' <returns>True, wenn der Schlüssel erfolgreich gelöscht wurde.</returns>
	Public Function SchlüsselLöschen(Sektion As String, Schlüssel As String) As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert
		SchlüsselLöschen = False

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'Inifile beschreiben
		SchlüsselLöschen = (WritePrivateProfileString(Sektion, Schlüssel, Nothing, m_Pfad) <> 0)

	End Function

	''' <summary>
	''' Liest alle Sektionen aus der Ini Datei in ein Array.
	''' </summary>
	''' <param name="BufferSize">Die Größe des anfänglichen Puffers zur Übergabe an die API (Standard = 1024).</param>
	Public Function SektionenLesen(Optional BufferSize As Integer = 1024) As String()
		On Error Resume Next

		'Vorbelegung Rückgabewert
		SektionenLesen = "".Split(vbNullChar)

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'prüfen, ob Datei existiert
		If File.Exists(m_Pfad) = False Then Exit Function

		'Inifile lesen
		Dim Buffer As String = Space(BufferSize)
		' Null section and key return all section names separated by nulls; "A\0B\0" splits into
		' "A", "B" and a trailing "".
		Dim CharsCopied As Integer = GetPrivateProfileString(vbNullString, vbNullString, "", Buffer, BufferSize, m_Pfad)

		'Wert zurück geben
		SektionenLesen = Left(Buffer, CharsCopied).Split(vbNullChar)
	End Function

	''' <summary>
	''' Umbenennen einer Ini-Sektion
	''' </summary>
	Public Function SektionRename(OldSchlüssel As String, NewSchlüssel As String) As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert 
		SektionRename = True

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'prüfen, ob Datei existiert
		If File.Exists(m_Pfad) = False Then Exit Function

		' Replaces every "[Old]" in the whole text case-insensitively, including in values or
		' comments. Returns True even when nothing was done. An ANSI file is converted first.
		If m_isUnicode = False Then convertANSI2UNICODE()
		File.WriteAllText(m_Pfad, Replace(File.ReadAllText(m_Pfad, Encoding.Unicode), $"[{OldSchlüssel}]", $"[{NewSchlüssel}]", 1, -1, CompareMethod.Text), Encoding.Unicode)

	End Function

	Public Function AddEmptyRowAtEnd(Sektion As String, Optional OnlyOneLineBetweenSections As Boolean = False) As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert
		AddEmptyRowAtEnd = True

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		If m_isUnicode = False Then convertANSI2UNICODE()

		If SektionExist(Sektion) = True Then
			Dim jetztwirdemptytext As String = "EMPTY"
			Dim jetztwirdeinleerzeichen As String = "EMPTY|EMPTY"
			' The API appends the placeholder key at the end of the section; it is then removed
			' again to leave a blank line.
			AddEmptyRowAtEnd = WritePrivateProfileString(Sektion, jetztwirdemptytext, jetztwirdeinleerzeichen, m_Pfad) <> 0

			If OnlyOneLineBetweenSections = False Then
				' Removing only the placeholder text keeps its line break, leaving one blank line
				' at the end of the section.
				File.WriteAllText(m_Pfad, Replace(File.ReadAllText(m_Pfad, Encoding.Default), "EMPTY=EMPTY|EMPTY", "", 1, -1, CompareMethod.Binary), Encoding.Unicode)
			Else

				' Read the file content
				Dim lines As String() = Split(File.ReadAllText(m_Pfad, Encoding.Default), vbCrLf, -1, CompareMethod.Binary)

				' Initialize variables
				Dim newContent As String = ""
				' Replaces the placeholder with one line break and drops the empty lines after it;
				' "a=1", placeholder, "", "", "[B]" becomes "a=1", "", "[B]".
				Dim skipNextLine As Boolean = False

				' Loop through the lines
				For i As Integer = 0 To UBound(lines)
					' Check if the current line is the one to remove
					If lines(i) = "EMPTY=EMPTY|EMPTY" Then
						skipNextLine = True
						newContent &= vbCrLf
					Else
						' If we need to skip the next line and it is not empty, stop skipping
						If skipNextLine AndAlso lines(i) <> "" Then
							skipNextLine = False
						End If
					End If

					' Append the line to the new content if not skipping
					If Not skipNextLine Then
						newContent &= lines(i) & If(i < UBound(lines), vbCrLf, "")
					End If
				Next

				' Write the new content back to the file in Unicode encoding
				File.WriteAllText(m_Pfad, newContent, Encoding.Unicode)
			End If
		End If
	End Function

	''' <summary>
	''' Prüft, ob eine Sektion in der INI-Datei existiert.
	''' </summary>
	''' <param name="Sektion">Name der gesuchten Sektion.</param>
	''' <param name="BufferSize">Die Größe des anfänglichen Puffers zur Übergabe an die API (Standard = 1024).</param>
	''' <returns>True, wenn die Sektion existiert, andernfalls False.</returns>
	Public Function SektionExist(Sektion As String, Optional BufferSize As Integer = 1024) As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert
		SektionExist = False

		' Whitespace-only names give False; names are compared trimmed and case-insensitively.
		If Sektion.Trim = "" Then Exit Function

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'prüfen, ob Datei existiert
		If File.Exists(m_Pfad) = False Then Exit Function

		'Inifile lesen
		Dim Buffer As String = Space(BufferSize)
		' Only names fitting into BufferSize characters are seen; later sections are not found.
		Dim CharsCopied As Integer = GetPrivateProfileString(vbNullString, vbNullString, "", Buffer, BufferSize, m_Pfad)

		'Wert zurück geben
		Dim Ergebnis As String() = Left(Buffer, CharsCopied).Split(vbNullChar)

		For x As Integer = 0 To UBound(Ergebnis)
			If Ergebnis(x).Trim = "" Then Continue For

			If Ergebnis(x).Trim.ToLower = Sektion.Trim.ToLower Then
				Return True
			End If
		Next

	End Function

	''' <summary>
	''' Sektion aus der IniFile in ein String array auslesen
	''' </summary>
	''' <param name="nSektion">Name der Sektion ohne eckige Klammern</param>
	''' <returns>Knvertiert den Sektionsinhalt in ein Array.</returns>
	Public Function SektionArray(nSektion As String) As String()
		Try

			'prüfen, ob Dateiname übergeben wurde
			If m_Pfad = "" Then Return Nothing

			'prüfen, ob Datei existiert
			If File.Exists(m_Pfad) = False Then Return Nothing

			SektionArray = File.ReadAllLines(m_Pfad, Encoding.Unicode)

			' Header lines must match "[name]" exactly apart from case, with no surrounding
			' spaces; the file is read as UTF-16 without conversion.
			Dim index As Integer = Array.FindIndex(SektionArray, Function(s) s.ToLower = $"[{nSektion.ToLower}]")
			If index > -1 Then
				' Reversing makes FindIndex hit the last header, and its index equals the number
				' of lines after that header; for {"[A]","x=1","[B]","y=2"} and A the result is
				' {"x=1"}.
				Array.Reverse(SektionArray)

				index = Array.FindIndex(SektionArray, Function(s) s.ToLower = $"[{nSektion.ToLower}]")
				If Not index > UBound(SektionArray) Then
					Array.Resize(SektionArray, index)
				End If

				Array.Reverse(SektionArray)

				' Cut at the next line that starts with "[" and ends with "]"; an empty section
				' gives an empty array, not Nothing.
				index = Array.FindIndex(SektionArray, Function(s) s.StartsWith("[") AndAlso s.EndsWith("]"))
				If index > -1 Then
					Array.Resize(SektionArray, index)
				End If
			Else
				Return Nothing
			End If

		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Public Function WertArray(nSortedArray() As String, nKey As String, ByRef nStartID As Integer, nMaxCounter As Integer, nMaxTrueFalse As Boolean) As String
		On Error Resume Next
		WertArray = ""

		'Den Key anpassen Rechte Seite abschneiden
		nKey = nKey & "="

		' Scans nStartID through nStartID + nMaxCounter, capped at UBound; with nStartID 2,
		' nMaxCounter 5 and UBound 4 it checks 2 to 4.
		nMaxCounter = nStartID + nMaxCounter
		If nMaxCounter > UBound(nSortedArray) Then nMaxCounter = UBound(nSortedArray)

		For iX As Integer = nStartID To nMaxCounter
			' The trimmed line must begin with the key directly followed by "=", so "Key = x" does
			' not match "Key".
			If Left(nSortedArray(iX).Trim, nKey.Length).ToLower = nKey.ToLower Then
				'Rückgabewert
				If nMaxTrueFalse Then nStartID = iX + 1
				WertArray = Right(nSortedArray(iX).Trim, nSortedArray(iX).Trim.Length - nKey.Length).Trim
				Exit For
			End If
		Next
		Return WertArray
	End Function

	''' <summary>
	''' Liest die Zeilen zu einer vorgegebenen Sektion ein.
	''' </summary>
	''' <param name="Sektion">Die Sektion aus der Ini Datei, deren Daten eingelesen werden sollen.</param>
	''' <param name="BufferSize">Die Größe des anfänglichen Puffers zur Übergabe an die API (Standard = 1024).</param>
	''' <returns>Ein Feld mit den Einträgen der Sektion.</returns>
	Public Function SektionGetLines(Sektion As String, Optional BufferSize As Integer = 65536) As Array
		On Error Resume Next

		' Element 0 is always an empty placeholder, so entries start at index 1 and a missing
		' section or file still yields a one-element array.
		Dim ergebnis(0) As String
		ergebnis(0) = ""

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad <> "" Then
			'prüfen, ob Datei existiert
			If File.Exists(m_Pfad) = True Then
				'Inifile lesen
				Dim Buffer As String = Space(BufferSize)
				' Section data longer than the buffer comes back cut off.
				Dim CharsCopied As Integer = GetPrivateProfileSection(Sektion, Buffer, BufferSize, m_Pfad)

				Dim Ergebnis1 As String() = Buffer.Split(vbNullChar)

				'prüfen ob Sektion vorhanden ist
				Dim CopiedOverAll As Long
				If (CharsCopied > 0 And CharsCopied <> 1048574) Then
					CopiedOverAll = BufferSize
					Dim ZeileX As Integer = 0
					' Each non-empty line consumes its length plus one null separator, so the
					' count stops after CharsCopied characters; for "a=1\0b=2\0" with CharsCopied
					' 8 it stops after 4 + 4.
					Do Until CopiedOverAll >= (BufferSize + CharsCopied)
						Dim Zeile As String = Ergebnis1(ZeileX)
						If Zeile.Length > 0 Then

							CopiedOverAll = CopiedOverAll + 1
							CopiedOverAll = CopiedOverAll + Zeile.Length

							'Letzte Zeile
							If Left(Zeile, Len("----------")) = "----------" Then Exit Do

							' Remarks: '
							If Not Zeile.Substring(0, 1) = ";" Then
								If Not Trim(Zeile) = "" Then
									If Zeile.Contains("=") = True Then
										ReDim Preserve ergebnis(UBound(ergebnis) + 1)
										ergebnis(UBound(ergebnis)) = Trim(Zeile)
									End If
								End If
							End If
						End If
						ZeileX = ZeileX + 1
					Loop
				End If
			End If
		End If

		SektionGetLines = ergebnis
	End Function

	''' <summary>
	''' Das Löschen einer angegebenen Sektion in der Ini-Datei.
	''' </summary>
	''' <param name="Sektion">Sektion der INI-Datei, die gelöscht werden soll.</param>
	''' <returns>True, wenn die Sektion erfolgreich gelöscht wurde.</returns>
	Public Function SektionLöschen(Sektion As String) As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert
		SektionLöschen = False

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'Inifile löschen
		SektionLöschen = (DeletePrivateProfileSection(Sektion, 0, 0, m_Pfad) <> 0)

	End Function

	''' <summary>
	''' Legt ein Backup der Ini-Datei an
	''' </summary>
	''' <param name="ZielDatei">Pfad und Dateiname, unter dem das Backup gespeichert werden soll.</param>
	''' <returns>True, wenn das Backup erfolgreich angelegt wurde.</returns>
	Public Function BackupAnlegen(ZielDatei As String) As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert
		BackupAnlegen = False

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'Alte Datei löschen
		'löschen(ohne Fehler-Behandlung)
		On Error Resume Next
		' An existing backup is deleted before the copy, so it is lost even if the copy then
		' fails.
		If File.Exists(ZielDatei) Then File.Delete(ZielDatei)
		If File.Exists(ZielDatei) Then Exit Function

		'Backup anlegen
		File.Copy(m_Pfad, ZielDatei, True)
		If File.Exists(ZielDatei) Then BackupAnlegen = True
	End Function

	''' <summary>
	''' Datei mit spezifiziertem Pfad löschen.
	''' </summary>
	''' <returns>True, wenn die Datei erfolgreich gelöscht wurde.</returns>
	Public Function DateiLöschen() As Boolean
		On Error Resume Next

		'Vorbelegung Rückgabewert
		DateiLöschen = False

		'prüfen, ob Dateiname übergeben wurde
		If m_Pfad = "" Then Exit Function

		'löschen(ohne Fehler-Behandlung)
		On Error Resume Next
		If File.Exists(m_Pfad) Then File.Delete(m_Pfad)

		' Also True when the file did not exist.
		If File.Exists(m_Pfad) = False Then DateiLöschen = True

	End Function

    ''' <summary>
    ''' File.ReadAllText entspricht der ANSI
    ''' File.ReadAllText(&gt;Pfad&lt;, Encoding.Unicode) entspricht der UniCode Format
    ''' </summary>
    ''' <remarks>File.ReadAllText(&gt;Pfad&lt;, Encoding.Unicode)</remarks>
    Private Function convertANSI2UNICODE() As Integer
		' Returns 1 when it created an empty UTF-16 file, 2 after converting, 0 if already UTF-16
		' and -1 on error. The flag stays False after an error, so the next write tries again.
		Dim ergebnis As Integer = -2

        Try
			If Not File.Exists(m_Pfad) Then
				Using sw As New StreamWriter(m_Pfad, True, Encoding.Unicode)
					sw.Write("")
					sw.Close()
					m_isUnicode = True
					ergebnis = 1
					Return ergebnis
				End Using
			End If

			' Open the file to read from.
			Dim UniCode As Boolean = True
			' CurrentEncoding reflects byte-order-mark detection only after a read, which is why
			' one line is read first.
			Using sr As StreamReader = New StreamReader(m_Pfad, True)
				sr.ReadLine() 'now read in the lines!
				' Only UTF-16 little-endian is named "Unicode", so UTF-8, big-endian and files
				' without a BOM all go on to be rewritten.
				If Not sr.CurrentEncoding.EncodingName.ToLower = "Unicode".ToLower Then
					UniCode = False
				End If
			End Using

			If Not UniCode Then
				' ReadAllText still honours a BOM, so UTF-8 or big-endian text survives; only
				' BOM-less files are read in the ANSI code page.
				File.WriteAllText(m_Pfad, System.IO.File.ReadAllText(m_Pfad, System.Text.Encoding.Default), System.Text.Encoding.Unicode)
				m_isUnicode = True
				ergebnis = 2
				Return ergebnis
			End If

			m_isUnicode = True
			ergebnis = 0

		Catch ex As Exception
			ergebnis = -1
			Return ergebnis
		End Try

		Return ergebnis

	End Function
End Class
