''' <summary>
''' Declares Win32 entry points for window frame and colour effects, task dialogs, window messaging,
''' and reading or rewriting resources in executable files. Declare Auto lets the runtime pick the
''' Unicode or ANSI export and marshal String arguments to match.
''' </summary>
Module NativeMethods

	''' <summary>
	''' Keep the fields in this order, since the structure is marshalled sequentially and
	''' DwmExtendFrameIntoClientArea reads them as left, right, top and bottom widths.
	''' </summary>
	Structure Margins

		Dim Left As Integer
		Dim Right As Integer
		Dim Top As Integer
		Dim Bottom As Integer

	End Structure

	Declare Auto Function FreeLibrary Lib "kernel32.dll" (hModule As IntPtr) As Boolean
	Declare Auto Function DwmExtendFrameIntoClientArea Lib "dwmapi.dll" (HandleToWindow As IntPtr, ByRef Margins As Margins) As Integer
	''' <summary>
	''' AttrSize must give the byte size of AttrValue, which is 4 for this Integer.
	''' </summary>
	Declare Auto Function DwmSetWindowAttribute Lib "dwmapi.dll" (hwndHandleToWindow As IntPtr, Attr As Integer, ByRef AttrValue As Integer, AttrSize As Integer) As Integer
	Declare Auto Function FindResource Lib "kernel32.dll" (hModule As IntPtr, lpID As Integer, lpType As String) As IntPtr
	Declare Auto Function LoadResource Lib "kernel32.dll" (hModule As IntPtr, hResInfo As IntPtr) As IntPtr
	Declare Auto Function LoadLibraryEx Lib "kernel32.dll" (FileName As String, FileInstance As IntPtr, Flags As UInteger) As IntPtr
	Declare Auto Function SizeofResource Lib "kernel32.dll" (hModule As IntPtr, hResInfo As IntPtr) As UInteger
	''' <summary>
	''' PushedButton is passed by reference so the dialog can write back the button that closed it.
	''' </summary>
	Declare Auto Function TaskDialog Lib "comctl32.dll" (HandleToWindow As IntPtr, Instance As IntPtr, WindowTitle As String, Heading As String, Content As String, Buttons As Integer, DialogIcon As Integer, ByRef PushedButton As Integer) As Integer
	Declare Auto Function FindWindow Lib "user32.dll" (ClassName As String, WindowName As String) As IntPtr
	Declare Auto Function PostMessage Lib "user32.dll" (HandleToWindow As IntPtr, Msg As UInteger, wParameter As IntPtr, lParameter As IntPtr) As Boolean
	''' <summary>
	''' Alias "#n" imports these three by ordinal rather than by export name, so their Visual Basic
	''' names are only local labels.
	''' </summary>
	Declare Auto Function GetImmersiveColorFromColorSetEx Lib "uxtheme.dll" Alias "#95" (dwImmersiveColorSet As UInteger, dwImmersiveColorType As UInteger, bIgnoreHighContrast As Boolean, dwHighContrastCacheMode As UInteger) As UInteger
	Declare Auto Function GetImmersiveColorTypeFromName Lib "uxtheme.dll" Alias "#96" (pName As IntPtr) As UInteger
	Declare Auto Function GetImmersiveUserColorSetPreference Lib "uxtheme.dll" Alias "#98" (bForceCheckRegistry As Boolean, bSkipCheckOnFail As Boolean) As Integer

	''' <summary>
	''' The enumeration keeps calling these callbacks while they return True and stops early once
	''' one returns False.
	''' </summary>
	Delegate Function EnumResNameProc(hModule As IntPtr, lpType As IntPtr, lpName As IntPtr, lParam As IntPtr) As Boolean
	Delegate Function EnumResLangProc(hModule As IntPtr, lpType As IntPtr, lpName As IntPtr, wLanguage As UShort, lParam As IntPtr) As Boolean
	Declare Auto Function EnumResourceNames Lib "kernel32.dll" (hModule As IntPtr, lpType As String, lpEnumFunc As EnumResNameProc, lParam As IntPtr) As Boolean
	Declare Auto Function EnumResourceLanguages Lib "kernel32.dll" (hModule As IntPtr, lpType As String, lpName As Integer, lpEnumFunc As EnumResLangProc, lParam As IntPtr) As Boolean
	''' <summary>
	''' Call these in order: BeginUpdateResource returns a handle, UpdateResource stages each change
	''' on it, and EndUpdateResource writes the changes with Discard False or drops them with True.
	''' </summary>
	Declare Auto Function BeginUpdateResource Lib "kernel32.dll" (FileName As String, DeleteExistingResources As Boolean) As IntPtr
	Declare Auto Function UpdateResource Lib "kernel32.dll" (hUpdate As IntPtr, lpType As String, lpName As Integer, wLanguage As UShort, lpData As Byte(), cb As UInteger) As Boolean
	Declare Auto Function EndUpdateResource Lib "kernel32.dll" (hUpdate As IntPtr, Discard As Boolean) As Boolean

End Module
