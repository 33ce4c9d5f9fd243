Imports System.Windows

Partial Public Class Application

    Public Shared baderror As Boolean = False

    ''' <summary>
    ''' The program's assembly information; its Version is the program version.
    ''' </summary>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

    Private Sub Application_Startup(ByVal Sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' Stored before the main window is created so code run during its construction can read
        ' it.
        cyreTia.DbCommon.versioninfo = Info.Version
        Dim MainWindow As New MenuWiz
        ' Window_Loaded, which flags a failed start, runs only after Show has returned, so the
        ' program is also closed from there.
        AddHandler MainWindow.Loaded, Sub() If baderror Then Me.Shutdown()
        MainWindow.Show()
        ' If a failure was flagged while the window was built or shown, the application closes
        ' right after.
        If baderror Then Me.Shutdown()

    End Sub

End Class
