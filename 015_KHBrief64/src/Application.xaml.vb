' Entry point that runs Pose.ProduceBrief64 on a single-threaded apartment thread, then exits.
Imports LanneVan

Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' WPF requires the entry thread to be single-threaded apartment.
    ''' </summary>
    <STAThread>
    Shared Sub Main()

        Pose.ProduceBrief64()

    End Sub
End Class
