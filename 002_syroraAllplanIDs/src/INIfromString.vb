''' <summary>
''' Vorwort:
''' Diese Klasse enthält Methoden zum Suchen und Arbeiten einen String statt einer Ini-Datei.
''' 
''' Hauptfunktionalitäten:
''' Einlesen des INI String-Formats:
''' Die Methode 'FillDictionary' ermöglicht es, einen String im INI-Format  einzulesen.
''' 
''' Parsen der Formatierung:
''' Die Methode 'FillDictionary' verarbeitet den INI-String, indem Zeilen und Einträge gemäß der INI-Formatierung aufgebrochen werden.
''' 
''' Dictionary-Nutzung:
''' Die Ergebnisse werden in einem Dictionary (Schlüssel: Wert)gespeichert, wobei der Schlüssel sich aus dem Namen der Sektion und dem Namen des Attributs (getrennt durch Null-Zeichen) zusammensetzt. Der Wert ist der entsprechende Wert des Attributs.
''' 
''' Ausgabe von Werten:
''' Die Methode 'WertLesen' ermöglicht es, einen Wert anhand von Sektion und Schlüssel abzufragen.
'''	Dabei wird der Parameter 'Standardwert' zurückgegeben, wenn kein Wert gefunden wird.
''' </summary>

Public Class INIfromString
	Public nDictionary As New Dictionary(Of String, String)

	''' <summary>
	''' Liest die Parameter aus einem INI-String und speichert sie in einem Wörterbuch.
	''' </summary>
	''' <param name="nString">Der Inhalt im INI-Format.</param>
	''' <param name="nClear">True: löscht den Inhalt vom vorherigen INI-String. False: alte Inhalte werden nicht gelöscht</param>
	Public Sub FillDictionary(nString As String, Optional nClear As Boolean = False)

		If nClear Then nDictionary.Clear()

		' CRLF is replaced first so it becomes one separator, not two.
		nString = Replace(nString, vbCrLf, vbNullChar)
		nString = Replace(nString, vbLf & vbCr, vbNullChar)
		nString = Replace(nString, vbLf, vbNullChar)
		nString = Replace(nString, vbCr, vbNullChar)

		Dim ZeilenSplit() As String = Split(nString, vbNullChar, , CompareMethod.Binary)
		Dim aktuellerKey As String = ""

		'Schleife zur Generierte neue Zeile durchlaufen
		For iX As Integer = 0 To UBound(ZeilenSplit)
			Dim ZeileX As String = ZeilenSplit(iX).Trim

			'Leerzeile überspringen
			If ZeileX = "" Then Continue For

			'Kommentare überspringen
			If Left(ZeileX, 1) = "'" Then Continue For
			If Left(ZeileX, 1) = ";" Then Continue For
			If Left(ZeileX, 1) = "#" Then Continue For

			' Sektionskey Suchen [1000]
			If Left(ZeileX, 1) = "[" AndAlso Right(ZeileX, 1) = "]" Then
				' Lines before the first section header are ignored because aktuellerKey is still
				' empty.
				aktuellerKey = Mid(ZeileX, 2, ZeileX.Length - 2).Trim

				' Value auslesen "PARAM=WERT"
			ElseIf InStr(ZeileX, "=") > 0 AndAlso aktuellerKey <> "" Then
				' Splits the line at the first "=" only, so values may contain "="; key and value
				' are trimmed, so "a = 1" stores key "a" and value "1".
				Dim aktuellerWert() As String = Split(ZeilenSplit(iX).TrimStart(New Char() {}), "=", 2, CompareMethod.Text)
				' Key is lowered section, a null char and lowered key. A repeated pair keeps the
				' later value, also across calls with nClear False.
				nDictionary(aktuellerKey.ToLower & vbNullChar & aktuellerWert(0).Trim.ToLower) = aktuellerWert(1).Trim
			End If

		Next
	End Sub

	''' <summary>
	''' Wert aus dem Wörterbuch lesen.
	''' </summary>
	''' <param name="Sektion">Sektion der INI-Datei, die den Parameter enthält.</param>
	''' <param name="Schlüssel">Parametername oder Bezeichnung.</param>
	''' <param name="Standardwert">Optionaler Standardwert, der zurückgegeben wird, wenn der Wert nicht gelesen werden kann.</param>
	''' <returns>Der Wert aus dem Wörterbuch oder der Standardwert, wenn der Wert nicht gefunden wird.</returns>

	Public Function WertLesen(Sektion As String, Schlüssel As String, Optional Standardwert As String = "") As String
		On Error Resume Next

		'Vorbelegung Rückgabewert
		WertLesen = Standardwert

		If nDictionary.Count < 1 Then Exit Function


		' Arguments are lowered but not trimmed.
		If nDictionary.ContainsKey(Sektion.ToLower & vbNullChar & Schlüssel.ToLower) = True Then
			WertLesen = nDictionary(Sektion.ToLower & vbNullChar & Schlüssel.ToLower)
		End If

	End Function

End Class
