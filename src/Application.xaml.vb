' Runs the app as a single instance and opens the main window only if the system copy of the
' edited file has build 9600 or later. Unhandled errors go to OnError, and the temp folder is
' deleted on exit.
Imports System.IO
Imports System.Threading

Partial Public Class Application
    Private Mutex As New Mutex(True, AppName)

    Public Sub New()
        InitializeComponent()
        AddHandler AppDomain.CurrentDomain.UnhandledException, Sub(s As Object, e As UnhandledExceptionEventArgs) OnError(CType(e.ExceptionObject, Exception))
    End Sub

    Public Sub Application_Startup() Handles Me.Startup
        ' When the field created the mutex, this process already owns it, so this wait succeeds
        ' only in the first instance; ReleaseMutex undoes just this wait, so the mutex stays held.
        If Mutex.WaitOne(TimeSpan.Zero, True) Then
            Mutex.ReleaseMutex()
            If File.Exists(Sys32Dir & EditFile) AndAlso FileVersionInfo.GetVersionInfo(Sys32Dir & EditFile).FileBuildPart >= 9600 Then
                Dim WC As New MainWindow
                WC.Show()
            Else
                Throw New Exception("This app is only compatible with Windows 8.1!")
            End If
        Else
            Current.Shutdown()
        End If
    End Sub

    Public Sub Application_Exit() Handles Me.[Exit]
        On Error Resume Next
        Directory.Delete(TempDir, True)
    End Sub

    Public Sub Application_DispatcherUnhandledException(sender As Object, e As Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        OnError(e.Exception)
        ' Marking the error handled keeps the app running after OnError shows it.
        e.Handled = True
    End Sub
End Class
