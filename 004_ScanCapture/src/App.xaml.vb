' Starts the application: the constructor runs a MainWindow that is given a fixed folder path.
Imports System.Windows
Imports DevExpress.Spreadsheet

Class App
    Inherits Application

    Dim objargs() As String
    ''' <summary>Application Entry Point.</summary>
    <STAThread()>
    Private Shared Sub Main(ByVal args As String())
    End Sub


    Sub New()

        Me.Run(New MainWindow("C:\ScanUser"))
    End Sub
End Class
