''' <summary>
''' Converts a document to HTML (or to a string) through the search engine's file converter, for the
''' preview of documents and the brief's checks. Errors are kept as "code text" lines.
''' </summary>
Public Class Converter
    Implements IDisposable

    ''' <summary>
    ''' The output formats; HTM is the value that callers also pass as the number &amp;HE2.
    ''' </summary>
    Public Enum FormatType
        HTM = &HE2
    End Enum

    Public Property InputFile As String = String.Empty
    Public Property OutputFile As String = String.Empty
    Public Property OutputFormat As FormatType = FormatType.HTM
    Public Property OutputToString As Boolean
    Public Property OutputString As String = String.Empty
    Public Property InputFields As String = String.Empty
    Public Property Hits As String = String.Empty
    Public Property AlphabetLocation As String = String.Empty
    Public Property BeforeHit As String = String.Empty
    Public Property AfterHit As String = String.Empty
    Public Property TimeoutSeconds As Integer
    Public Property MaxSize As Integer
    ''' <summary>
    ''' When set, each conversion and its errors are written to the debug output.
    ''' </summary>
    Public Property LogProcess As Boolean

    Private moErrors As New List(Of String)

    Public ReadOnly Property ErrorCount As Integer
        Get
            Return moErrors.Count
        End Get
    End Property

    ''' <summary>
    ''' The errors of the last Execute, one "code text" per line.
    ''' </summary>
    Public ReadOnly Property Errors As String
        Get
            Return String.Join(vbCrLf, moErrors)
        End Get
    End Property

    Public Sub Execute()
        moErrors.Clear()
        OutputString = String.Empty
        Using oConverter As New dtSearch.Engine.FileConverter
            oConverter.InputFile = InputFile
            oConverter.OutputFile = OutputFile
            oConverter.OutputToString = OutputToString
            oConverter.BeforeHit = BeforeHit
            oConverter.AfterHit = AfterHit
            oConverter.MaxSize = MaxSize
            Dim oTask As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() oConverter.Execute())
            If TimeoutSeconds > 0 AndAlso Not oTask.Wait(TimeoutSeconds * 1000) Then
                moErrors.Add("12 The conversion did not finish within " & TimeoutSeconds.ToString & " seconds")
            Else
                oTask.Wait()
                For n As Integer = 0 To oConverter.Errors.Count - 1
                    moErrors.Add(oConverter.Errors.Message(n))
                Next
                If OutputToString Then OutputString = oConverter.OutputString
            End If
        End Using
        If LogProcess Then
            Debug.WriteLine("KHDTSearch.Converter " & InputFile & " -> " & If(OutputToString, "(string)", OutputFile) & " " & Errors)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moErrors.Clear()
    End Sub

End Class
