''' <summary>
''' The start of the updater. DorreRa's Check for Update runs ObroVio.exe and writes
''' "version,server,database,instance,TDF,path" as one line to its standard input (the values
''' joined by commas, spaces in the path as ?); the wizard opens with those values.
''' </summary>
Module Program

    <STAThread>
    Sub Main(ByVal args() As String)
        Dim sValues() As String = Console.In.ReadLine().Split(","c)
        Dim oApp As New System.Windows.Application
        oApp.Run(New MainWindow(sValues(0), sValues(1), sValues(2), sValues(3), sValues(4), sValues(5)))
    End Sub

End Module
