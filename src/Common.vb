' Shared helpers for stopping and restarting Explorer, for swapping a system file, and for images,
' accent colour, links and error dialogs. ReplaceFile drives the swap: it asks Explorer to close,
' moves the old file into TempDir under an unused GUID name, kills any Explorer still running,
' copies in the new file, then starts Explorer again.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop

Module Common
#Region "Explorer"
    Sub StartExplorer()
        ' Shell waits for RunAs to finish, and any nonzero return is treated as failure.
        If Interaction.Shell("RunAs /TrustLevel:0x10000 explorer.exe", AppWinStyle.Hide, True) <> 0 Then Throw New Exception("Unable to start Explorer!")
    End Sub

    Sub CloseExplorer()
        Dim TrayWindow As IntPtr = NativeMethods.FindWindow("Shell_TrayWnd", "")
        ' If the message cannot be posted to the tray window, explorer is force-killed without
        ' waiting.
        If NativeMethods.PostMessage(TrayWindow, 1460, IntPtr.Zero, IntPtr.Zero) = False Then Interaction.Shell("TaskKill /F /IM explorer.exe", AppWinStyle.Hide, False)
    End Sub

    Sub KillExplorer()
        For Each Proc As Process In Process.GetProcessesByName("explorer")
            ' Each process gets one second to exit after CloseExplorer's request before it is
            ' killed.
            If Proc.WaitForExit(1000) = False Then Proc.Kill()
        Next
    End Sub
#End Region

#Region "File Operations"
    Sub TakeOwnership(FilePath As String)
        ' Both commands are started without waiting, so they may still be running when the caller
        ' continues.
        Interaction.Shell("CMD /C TakeOwn /F """ & FilePath & """", AppWinStyle.Hide, False)
        Interaction.Shell("CMD /C ICACLS ""%WinDir%\system32\" & FilePath & """ /Grant Everyone:F /Grant Administrators:F /Grant %UserName%:F", AppWinStyle.Hide, False)
    End Sub

    Sub ReplaceFile(OldFilePath As String, NewFilePath As String, DeleteNewFile As Boolean)
        'Close Explorer
        CloseExplorer()
        'Backup Existing File
        Dim NewGuid As Guid
        ' A new GUID is drawn until its name is unused in TempDir, so earlier backups are never
        ' overwritten.
        Do
            NewGuid = Guid.NewGuid
        Loop Until File.Exists(TempDir & NewGuid.ToString) = False
        TakeOwnership(OldFilePath)
        Try
            File.Move(OldFilePath, TempDir & NewGuid.ToString)
        Catch ex As UnauthorizedAccessException
            ' Access failures are rethrown with a message that tells the user what to do.
            Throw New Exception("Unable to access " & EditFile & "! Please take ownership of " & EditFile & " and try again!")
        End Try
        'Kill Explorer
        KillExplorer()
        File.Copy(NewFilePath, OldFilePath)
        If DeleteNewFile = True Then File.Delete(NewFilePath)
        'Start Explorer
        StartExplorer()
    End Sub
#End Region

#Region "Image Operations"
    Function GetImage(ModuleInstance As IntPtr, ImageID As Integer) As Windows.Media.Imaging.BitmapImage
        Dim resHandle As IntPtr = NativeMethods.FindResource(ModuleInstance, ImageID, "IMAGE")
        Dim resSize As UInt32 = NativeMethods.SizeofResource(ModuleInstance, resHandle)
        ' The array is sized to the resource length, for example 4096 bytes gives indices 0 to
        ' 4095.
        Dim resdata(resSize - 1) As Byte
        Marshal.Copy(NativeMethods.LoadResource(ModuleInstance, resHandle), resdata, 0, resSize)
        Dim BmpImg As New Windows.Media.Imaging.BitmapImage
        BmpImg.BeginInit()
        BmpImg.StreamSource = New MemoryStream(resdata)
        BmpImg.EndInit()
        Return BmpImg
    End Function

    Function ToBitmap(BmpImg As Windows.Media.Imaging.BitmapImage) As Bitmap
        Dim bmp As Bitmap
        Using outStream As New MemoryStream
            Dim enc As Windows.Media.Imaging.BitmapEncoder = New Windows.Media.Imaging.PngBitmapEncoder
            enc.Frames.Add(Windows.Media.Imaging.BitmapFrame.Create(BmpImg))
            enc.Save(outStream)
            ' GDI+ needs a bitmap's stream to stay open, so the image is copied into a new Bitmap
            ' before the stream is disposed.
            Using bit As Bitmap = New Bitmap(outStream)
                bmp = New Bitmap(bit)
            End Using
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Fits the image into a transparent Size by Size square, keeping its aspect ratio and centring
    ''' it. For example, 200x100 at Size 64 is drawn as 64x32 at y offset 16.
    ''' </summary>
    Function Resize(img As Bitmap, Size As Integer) As Image
        Dim resized As Bitmap
        Dim newHeight As Integer
        Dim newWidth As Integer
        Dim originX As Integer
        Dim originY As Integer

        If img.Height > img.Width Then
            newWidth = CInt((img.Width * Size) / img.Height)
            newHeight = Size
            originX = CInt((Size - newWidth) / 2)
            originY = 0
        Else
            newWidth = Size
            newHeight = CInt((img.Height * Size) / img.Width)
            originX = 0
            originY = CInt((Size - newHeight) / 2)
        End If

        resized = New Bitmap(Size, Size)

        Using g = Graphics.FromImage(resized)
            g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
            g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality

            Using atts As New Drawing.Imaging.ImageAttributes()
                ' Mirrored tiling keeps edge pixels from blending with transparent space during
                ' bicubic scaling.
                atts.SetWrapMode(Drawing2D.WrapMode.TileFlipXY)
                g.DrawImage(img, New Rectangle(originX, originY, newWidth, newHeight), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, atts)
            End Using
        End Using
        Return resized
    End Function

    Function GetAccentColor() As Windows.Media.SolidColorBrush
        Dim AccentStrPtr As IntPtr = Marshal.StringToHGlobalUni("ImmersiveStartSelectionBackground")
        Dim AccentRGB As UInteger = NativeMethods.GetImmersiveColorFromColorSetEx(NativeMethods.GetImmersiveUserColorSetPreference(False, False), NativeMethods.GetImmersiveColorTypeFromName(AccentStrPtr), False, 0)
        Marshal.FreeHGlobal(AccentStrPtr)
        ' The native value is split from its high byte down, so AccentBytes(0) holds the top byte
        ' and AccentBytes(3) the lowest.
        Dim AccentBytes As Byte() = {CByte((&HFF000000UI And AccentRGB) >> 24), CByte((&HFF0000UI And AccentRGB) >> 16), CByte((&HFF00UI And AccentRGB) >> 8), CByte(&HFFUI And AccentRGB)}
        ' The value is read as alpha, blue, green, red from high to low byte. For example,
        ' &HFF3366CC gives A=FF, R=CC, G=66, B=33.
        Return New Windows.Media.SolidColorBrush(Windows.Media.Color.FromArgb(AccentBytes(0), AccentBytes(3), AccentBytes(2), AccentBytes(1)))
    End Function
#End Region

#Region "Other"
    Sub OpenURL(URL As String)
        Try
            ' The URL is first opened with its default handler, and Internet Explorer is tried
            ' only if that fails.
            Process.Start(URL)
        Catch ex As Win32Exception
            Try
                Process.Start("iexplore", URL)
            Catch ex2 As Win32Exception
                Throw New Exception("Internet Explorer is uninstalled and no browser is correctly set as default. Please set a default browser and try again!")
            End Try
        End Try
    End Sub

    Sub OnError(e As Exception)
        ' The message is tagged with the name of the method that threw.
        Dim ErrStr As String = e.Message & " [" & e.TargetSite.Name & "]"
        Dim currentWindow As Window
        Try
            currentWindow = Application.Current.MainWindow
            NativeMethods.TaskDialog(If(currentWindow Is Nothing, IntPtr.Zero, New WindowInteropHelper(currentWindow).Handle), IntPtr.Zero, AppName, "Error", ErrStr, 0, 65529, 0)
        Catch ex As EntryPointNotFoundException
            MessageBox.Show(ErrStr, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region
End Module
