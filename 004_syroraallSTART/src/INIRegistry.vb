Imports Microsoft.Win32

''' <summary>
''' Liest und schreibt Werte der Registry (HKEY_LOCAL_MACHINE, HKEY_CLASSES_ROOT) über
''' Microsoft.Win32.Registry.
''' </summary>
Public Class INIRegistry

	Public Enum ERegistryPossibleRoots
		HKEY_CLASSES_ROOT
		HKEY_LOCAL_MACHINE
	End Enum

	Private Function RootKey(nRoot As ERegistryPossibleRoots) As RegistryKey
		If nRoot = ERegistryPossibleRoots.HKEY_CLASSES_ROOT Then Return Registry.ClassesRoot
		Return Registry.LocalMachine
	End Function

	''' <summary>
	''' Wert aus der Registry lesen.
	''' </summary>
	''' <param name="nKey">Schlüssel unterhalb der Wurzel, z.B. "SOFTWARE\Firma".</param>
	''' <param name="nValueName">Name des Wertes; "" ist der Standardwert des Schlüssels.</param>
	''' <returns>Der Wert als Text, oder nDefault, wenn Schlüssel oder Wert fehlen.</returns>
	Public Function QueryValue(nRoot As ERegistryPossibleRoots, nKey As String, nValueName As String, Optional nDefault As String = "") As String
		Try
			Using oKey As RegistryKey = RootKey(nRoot).OpenSubKey(nKey)
				If oKey Is Nothing Then Return nDefault
				Return CStr(oKey.GetValue(nValueName, nDefault))
			End Using
		Catch ex As Exception
			Return nDefault
		End Try
	End Function

	''' <summary>
	''' Legt den Schlüssel mit allen fehlenden Ebenen an und schreibt den Wert.
	''' </summary>
	''' <returns>True, wenn der Wert geschrieben wurde.</returns>
	Public Function CreateValue(nRoot As ERegistryPossibleRoots, nKey As String, nValueName As String, nValue As String) As Boolean
		Try
			Using oKey As RegistryKey = RootKey(nRoot).CreateSubKey(nKey)
				oKey.SetValue(nValueName, nValue)
			End Using
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function

End Class
