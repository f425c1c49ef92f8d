' Starts a WPF application and runs the main window until shutdown.
Imports System.Windows

Module Program
    ''' <summary>
    ''' WPF objects must be created on a single-threaded apartment thread.
    ''' </summary>
    <STAThread>
    Sub Main()
        Dim app As New Application()
        app.Run(New MainWindow())
    End Sub
End Module
