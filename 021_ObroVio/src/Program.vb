''' <summary>
''' The start of the updater. DorreRa's Check for Update runs
''' ObroVio.exe "version,server,database,instance,TDF,path" (one argument, the values joined by
''' commas, spaces in the path as ?); the wizard opens with those values.
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim sValues() As String = args(0).Split(","c)
        Dim oApp As New System.Windows.Application
        oApp.Run(New MainWindow(sValues(0), sValues(1), sValues(2), sValues(3), sValues(4), sValues(5)))
    End Sub

End Module
