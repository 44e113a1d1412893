' Shared names and paths; both directory strings end in a backslash so file names can be appended
' directly.
Imports System.IO

Module [Module]
    Public Const AppName As String = "Windows 8.1 Charms Bar Customizer"
    Public Const EditFile As String = "twinui.dll"
    Public Sys32Dir As String = Environment.SystemDirectory & "\"
    Public TempDir As String = Path.Combine(Path.GetTempPath, "W81CBC\")
End Module
