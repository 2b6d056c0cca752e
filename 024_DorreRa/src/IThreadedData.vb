''' <summary>
''' A load that runs on its own thread (ThreadedDiaryPage, ThreadedDocumentPage): Start begins it,
''' SetFinished is called back on the UI thread when a part is done, and Finished is raised when
''' all of it is; Success and ex tell how it went.
''' </summary>
Public Interface IThreadedData
    Event Finished()
    Sub SetFinished()
    Sub Start()
    Property ex As System.Exception
    Property Success As Boolean
End Interface
