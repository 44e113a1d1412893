Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports Microsoft.Win32

Partial Public Class MainWindow
    ' The pixel width of each original image, by ID; a chosen picture is resized to it.
    Private OriginalWidths As New Dictionary(Of Integer, Integer)
    ' The resized pictures that Apply writes, by the ID of the image they replace.
    Private Replacements As New Dictionary(Of Integer, Drawing.Image)

    Public Sub MainWindow_SourceInitialized() Handles Me.SourceInitialized
        ' The glass frame covers the whole client area and shows through the transparent
        ' background.
        Dim Source As HwndSource = HwndSource.FromHwnd(New WindowInteropHelper(Me).Handle)
        Source.CompositionTarget.BackgroundColor = Windows.Media.Colors.Transparent
        NativeMethods.DwmExtendFrameIntoClientArea(Source.Handle, New NativeMethods.Margins With {.Left = -1, .Right = -1, .Top = -1, .Bottom = -1})
    End Sub

    Public Sub MainWindow_Loaded() Handles Me.Loaded
        Title = AppName
        ImageList.Background = GetAccentColor()
        ' 2 is LOAD_LIBRARY_AS_DATAFILE: the resources are read without running the library.
        Dim ModuleInstance As IntPtr = NativeMethods.LoadLibraryEx(Sys32Dir & EditFile, IntPtr.Zero, 2)
        NativeMethods.EnumResourceNames(ModuleInstance, "IMAGE",
            Function(hModule As IntPtr, lpType As IntPtr, lpName As IntPtr, lParam As IntPtr)
                Dim ID As Integer = lpName.ToInt32
                Dim Original As Windows.Media.Imaging.BitmapImage = GetImage(hModule, ID)
                OriginalWidths(ID) = Original.PixelWidth
                ImageList.Items.Add(New Image With {.Source = Original, .Tag = ID, .Width = 64, .Height = 64})
                Return True
            End Function, IntPtr.Zero)
        NativeMethods.FreeLibrary(ModuleInstance)
    End Sub

    Public Sub ReplaceButton_Click() Handles ReplaceButton.Click
        Dim Selected As Image = ImageList.SelectedItem
        Dim Dialog As New OpenFileDialog With {.Filter = "Pictures|*.png;*.jpg;*.jpeg;*.bmp;*.gif;*.tif;*.tiff"}
        If Selected Is Nothing OrElse Dialog.ShowDialog(Me) <> True Then Exit Sub
        Dim Picture As New Windows.Media.Imaging.BitmapImage(New Uri(Dialog.FileName))
        Replacements(Selected.Tag) = Resize(ToBitmap(Picture), OriginalWidths(Selected.Tag))
        Selected.Source = Picture
        ApplyButton.IsEnabled = True
    End Sub

    Public Sub ApplyButton_Click() Handles ApplyButton.Click
        Dim NewFile As String = TempDir & EditFile
        Directory.CreateDirectory(TempDir)
        File.Copy(Sys32Dir & EditFile, NewFile, True)
        ' The language of each replaced image is read from the copy before it is opened for
        ' writing.
        Dim Languages As New Dictionary(Of Integer, UShort)
        Dim ModuleInstance As IntPtr = NativeMethods.LoadLibraryEx(NewFile, IntPtr.Zero, 2)
        For Each ID As Integer In Replacements.Keys
            NativeMethods.EnumResourceLanguages(ModuleInstance, "IMAGE", ID,
                Function(hModule As IntPtr, lpType As IntPtr, lpName As IntPtr, wLanguage As UShort, lParam As IntPtr)
                    Languages(ID) = wLanguage
                    Return True
                End Function, IntPtr.Zero)
        Next
        NativeMethods.FreeLibrary(ModuleInstance)
        Dim UpdateHandle As IntPtr = NativeMethods.BeginUpdateResource(NewFile, False)
        For Each Replacement As KeyValuePair(Of Integer, Drawing.Image) In Replacements
            Using PngStream As New MemoryStream
                Replacement.Value.Save(PngStream, ImageFormat.Png)
                NativeMethods.UpdateResource(UpdateHandle, "IMAGE", Replacement.Key, Languages(Replacement.Key), PngStream.ToArray, PngStream.Length)
            End Using
        Next
        If NativeMethods.EndUpdateResource(UpdateHandle, False) = False Then Throw New ComponentModel.Win32Exception
        ' TakeOwnership puts the file's name after system32, so it is given by its name alone.
        Environment.CurrentDirectory = Sys32Dir
        ReplaceFile(EditFile, NewFile, True)
    End Sub
End Class
