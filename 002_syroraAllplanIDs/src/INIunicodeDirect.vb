Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Stateless counterpart of INIunicode taking the file name on each call.
''' </summary>
Module INIunicodeDirect

	Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW"  _
	  (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String,  _
	  ByVal lpFileName As String) As Integer

	Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW"  _
	  (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String,  _
	  ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

	''' <summary>
	''' UNICODE direkt schreiben, vorher wird die Datei nach UNICODE konvertiert
	''' </summary>
	''' <returns>Returns 0 (zero) on failure, nonzero value on success.</returns>
	Public Function DirectWrite(nFileName As String, nSektion As String, nKey As String, nValue As String) As Long
		On Error Resume Next
		DirectWrite = 0

		' The conversion result is discarded; the write runs even after a failed conversion.
		convertANSI2UNICODE(nFileName).ToString()

		DirectWrite = WritePrivateProfileString(nSektion, nKey, nValue, nFileName)

	End Function

	''' <summary>
	''' Ohne Kontrolle
	''' </summary>
	Public Function DirectRead(nFile As String, nSektion As String, nKey As String, Optional nDefault As String = "", Optional nBufferSize As Integer = 1024) As String
		On Error Resume Next

		'Vorbelegung Rückgabewert
		DirectRead = nDefault


		' Unlike INIunicode.WertLesen, an empty value is returned as "" rather than replaced by
		' nDefault.
		If Not File.Exists(nFile) Then Exit Function

		'Inifile lesen
		Dim Buffer As String = Space(nBufferSize)
		Dim CharsCopied As Integer = GetPrivateProfileString(nSektion, nKey, nDefault, Buffer, nBufferSize, nFile)

		'Wert zurück geben
		DirectRead = Left(Buffer, CharsCopied)

	End Function

	''' <summary>
	''' File.ReadAllText entspricht der ANSI
	''' File.ReadAllText(&gt;Pfad&lt;, Encoding.Unicode) entspricht der UniCode Format
	''' </summary>
	''' <remarks>File.ReadAllText(&gt;Pfad&lt;, Encoding.Unicode)</remarks>
	Private Function convertANSI2UNICODE(nFile As String) As Integer
		' Same return codes as the class version, but without any cached state, so every
		' DirectWrite checks the file again.
		Dim ergebnis As Integer = -2

		Try
			If Not File.Exists(nFile) Then
				Using sw As New StreamWriter(nFile, True, Encoding.Unicode)
					sw.Write("")
					sw.Close()
					ergebnis = 1
					Return ergebnis
				End Using
			End If

			' Open the file to read from.
			Dim UniCode As Boolean = True
			Using sr As StreamReader = New StreamReader(nFile, True)
				sr.ReadLine() 'now read in the lines!
				If Not sr.CurrentEncoding.EncodingName.ToLower = "Unicode".ToLower Then
					UniCode = False
				End If
			End Using

			If Not UniCode Then
				File.WriteAllText(nFile, System.IO.File.ReadAllText(nFile, System.Text.Encoding.Default), System.Text.Encoding.Unicode)
				ergebnis = 2
				Return ergebnis
			End If

			ergebnis = 0

		Catch ex As Exception
			ergebnis = -1
			Return ergebnis
		End Try

		Return ergebnis

	End Function

End Module
