' Reads and writes whole text files as ANSI or UTF-16, and finds a file's encoding from its
' leading byte-order mark. GetEncodingOfFile asks DetectEncodingFromBom, which tests each
' installed encoding against the bytes through DataStartsWithBom. The read and write helpers share
' no state; each opens and closes its own stream.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Module _WriteRead

	Public Function txt_ReadAll(nDatei As String, Optional UnicodeEncoding As Boolean = False) As String
		On Error Resume Next

		'Vorbelegung Rückgabewert
		Dim Ergebnis As String = ""

		If Not File.Exists(nDatei) Then Return Ergebnis

		' UnicodeEncoding True picks UTF-16 little-endian through Encoding.Unicode; otherwise the
		' system default ANSI code page is used.
		Dim nenc As Encoding = System.Text.Encoding.Default
		If UnicodeEncoding = True Then nenc = System.Text.Encoding.Unicode

		Dim sr As New StreamReader(nDatei, nenc)
		Ergebnis = sr.ReadToEnd()
		sr.Close()
		sr = Nothing

		Return Ergebnis
	End Function

	Public Function txt_WriteAll(nDatei As String, nValue As String, nAppend As Boolean, Optional UnicodeEncoding As Boolean = False) As String
		On Error Resume Next

		'Vorbelegung Rückgabewert
		Dim ergebnis As String = ""

		If nDatei.Trim = "" Then Return ergebnis

		Dim nenc As Encoding = System.Text.Encoding.Default
		If UnicodeEncoding = True Then nenc = System.Text.Encoding.Unicode

		' nAppend True adds to the end of an existing file, False replaces its content, and a
		' missing file is created either way.
		Dim sr As New StreamWriter(nDatei, nAppend, nenc)
		sr.Write(nValue)
		sr.Close()
		sr = Nothing

		Return ergebnis
	End Function

	Public Function GetEncodingOfFile(nFile As String) As Encoding
		On Error Resume Next

		'Vorbelegung Rückgabewert
		Dim ergebnis As Encoding = Encoding.ASCII

		Dim byteArray As Byte() = File.ReadAllBytes(nFile)

		' The encoding with the longest matching BOM wins, so a UTF-32 little-endian file is not
		' taken for UTF-16, whose shorter BOM matches the same first bytes.
		Dim enc = DetectEncodingFromBom(byteArray)

		If enc Is Nothing Then
			' No read happens here, so CurrentEncoding reports the Encoding.Default passed in.
			Using sr As StreamReader = New StreamReader(nFile, Encoding.Default)
				ergebnis = sr.CurrentEncoding
			End Using
		Else
			ergebnis = enc
		End If
		Return ergebnis
	End Function


	Private Function DetectEncodingFromBom(data As Byte()) As Encoding
		On Error Resume Next
		Return Encoding.GetEncodings().Select(Function(info) info.GetEncoding()).OrderByDescending(Function(enc) enc.GetPreamble().Length).FirstOrDefault(Function(enc) DataStartsWithBom(data, enc))
	End Function

	Private Function DataStartsWithBom(data As Byte(), enc As Encoding) As Boolean
		On Error Resume Next
		Dim bom As Byte() = enc.GetPreamble()
		' Empty preambles never match, and data shorter than the preamble is rejected, so a 2-byte
		' file cannot match a 3-byte preamble.
		If bom.Length <> 0 AndAlso data.Length >= bom.Length Then
			Return data.Zip(bom, Function(x, y) x = y).All(Function(x) x)
		End If
		Return False
	End Function

End Module
