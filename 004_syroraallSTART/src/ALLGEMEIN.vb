' Launches a desktop program whose version comes from this executable's own file name. It reads
' that version's install folder from the registry and stops with a message if the folder, the
' program or the COM server DLL is missing. It then points a type library's registry entries at
' that DLL in every hive variant and reads them back, stopping with an administrator hint if any
' entry differs, and finally starts the program.
#Region "Imports"
Imports Microsoft.Win32
#End Region

Module Allgemein

  Sub Main()
    ' With this in effect a failing statement does not stop Main; the later checks on the registry
    ' values and files are what catch problems.
    On Error Resume Next
    Dim strExe As String = System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName
    ' The last four characters of the executable name are taken as the version, e.g.
    ' "C:\Tools\Start2024.exe" loses ".exe" to give "C:\Tools\Start2024", and Right then yields
    ' "2024", so the key read is "...\2024.0\InstallRoot".
    strExe = Left(strExe, strExe.Length - 4)
    strExe = Right(strExe, 4)
    If Not IsNumeric(strExe) Then strExe = "2027" ' for Debug

    Dim oINIRegistry As INIRegistry
    oINIRegistry = New INIRegistry
    Dim strLW As String = oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & strExe & ".0\InstallRoot", "ProgramDrive", "")
    Dim strPF As String = oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & strExe & ".0\InstallRoot", "ProgramPath", "")
    Dim strZIEL As String = strLW & strPF & "\" & oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Nemetschek\Allplan\" & strExe & ".0\InstallRoot", "ProgramName", "")
    ' The COM server DLL is looked up in the program folder (drive plus path), not next to the
    ' file named by ProgramName.
    Dim strAllcom As String = strLW & strPF & "\NemAll_AllplanComServer10.dll"

    'Kontrolle
    If strLW.Trim = "" OrElse strPF.Trim = "" Then
      ' End ends the whole process at once, so no later step runs after any of these messages.
      MsgBox("No Registry Infos available for '" & strExe & "'", MsgBoxStyle.MsgBoxSetForeground, "Info")
      End
    Else
      If Not System.IO.File.Exists(strZIEL) Then
        MsgBox("Program not available:" & vbCrLf & strZIEL, MsgBoxStyle.MsgBoxSetForeground, "Info")
        End
      Else
        If Not System.IO.File.Exists(strAllcom) Then
          MsgBox("Allcom not available:" & vbCrLf & strAllcom, MsgBoxStyle.MsgBoxSetForeground, "Info")
          End
        End If
      End If
    End If

    ' Sets the default value of the win32 and win64 subkeys of version 1.0, locale 0, so both
    ' 32-bit and 64-bit clients resolve the type library to this DLL. The returned results are
    ' only printed for debugging; the read-back below decides success.
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", strAllcom))

    ' The same entries are written again under HKEY_LOCAL_MACHINE\SOFTWARE\Classes and both
    ' Wow6432Node placements, so every view a client may read holds the same path.
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", strAllcom))
    Debug.Print(oINIRegistry.CreateValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", strAllcom))

    'Check
    If oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_CLASSES_ROOT, "Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Classes\Wow6432Node\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win32", "", "") <> strAllcom OrElse _
    oINIRegistry.QueryValue(INIRegistry.ERegistryPossibleRoots.HKEY_LOCAL_MACHINE, "SOFTWARE\Wow6432Node\Classes\TypeLib\{CBA093C2-998C-11D2-A4E4-0000D1106F9C}\1.0\0\win64", "", "") <> strAllcom Then
      ' Reached when any of the ten read-back values is not exactly the DLL path. Writing to these
      ' hives normally needs elevated rights, hence the hint to run as administrator.
      MsgBox("Allcom can not be registered:" & vbCrLf & strAllcom & vbCrLf & vbCrLf & "Run Program as Administrator", MsgBoxStyle.MsgBoxSetForeground, "Info")
      End
    End If

    'Run Program
    Err.Clear()
    ' Err was cleared just before, so a non-zero Err.Number on the next line comes only from
    ' Shell. Shell starts the program without waiting for it, and this launcher then ends.
    Shell(strZIEL, AppWinStyle.NormalFocus)
    If Err.Number <> 0 Then MsgBox("Program can not be started:" & vbCrLf & strZIEL, MsgBoxStyle.MsgBoxSetForeground, "Info")
    End

  End Sub

End Module
