' Builds a document-list request for one matter as an XML tree, runs the query on a background STA
' thread, and signals completion back on the UI thread. The caller sets the write-only filter and
' sort properties, calls Start, then handles Finished. After that, results sit in the public
' oList, oIssues, nTotal and SelectedItem fields, and Success or LastException tells how the run
' ended. GetDocumentList's Finally sends SetFinished to the WPF dispatcher, which starts a short
' Windows Forms timer; its first tick restores the cursor and raises Finished. KillStale tears a
' run down once ten seconds have passed since construction.
Imports System.Threading
Imports System.Xml

Public Class ThreadedDocumentPage
    Implements IThreadedData, IDisposable

    Private msMatterCode As String = String.Empty
    Private mnDocFolderID As Integer
    Private mnSelectedTrackReference As Integer
    ''' <summary>
    ''' When False, the request asks for page 1 with a page size of 200; when True, no paging
    ''' attributes are sent.
    ''' </summary>
    Public Property GetFullPage As Boolean = False

    ''' <summary>
    ''' Returns False and does nothing if fewer than 10 seconds have passed since mdLastRun, which
    ''' is only set at construction. Otherwise it closes all DB connections and pumps pending
    ''' Windows Forms messages on the UI dispatcher. It then discards the shared finish timer so no
    ''' Finished comes from it, and interrupts and aborts the worker thread if it is still alive.
    ''' Each step swallows its own exceptions so the teardown keeps going.
    ''' </summary>
    Public Function KillStale() As Boolean

        If DateDiff(DateInterval.Second, mdLastRun, DateTime.Now) < 10 Then Return False

        DBCode.KillAllConnections()

        If Not System.Windows.Application.Current Is Nothing AndAlso Not System.Windows.Application.Current.Dispatcher Is Nothing Then
            Try
                ' Invoke blocks until the UI thread has run DoEvents at Render priority.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         System.Windows.Forms.Application.DoEvents()
                                                                     End Sub, System.Windows.Threading.DispatcherPriority.Render)
            Catch
            End Try
        End If

        If Not mtFinished Is Nothing Then
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If

        If Not moThread Is Nothing Then
            Try
                If moThread.IsAlive Then
                    Try
                        moThread.Interrupt()
                    Catch
                    End Try
                    Try
                        moThread.Abort()
                    Catch
                    End Try
                End If
            Catch
            End Try
            Try
                moThread = Nothing
            Catch
            End Try
        End If

        Return True

    End Function

    Public Sub New(ByVal sMatterCode As String, ByVal nDocFolderID As Integer, ByVal nSelectedTrackReference As Integer)
        MyBase.New()

        msMatterCode = sMatterCode
        mnDocFolderID = nDocFolderID
        mnSelectedTrackReference = nSelectedTrackReference

        ' The thread is only created here; Start launches it, so every property must be set before
        ' Start is called.
        moThread = New Threading.Thread(AddressOf GetDocumentList)

    End Sub

#Region "Private Variables"
    Private moThread As System.Threading.Thread

    Private mdLastRun As Date = Date.Now

    ''' <summary>
    ''' Shared by all instances, so SetFinished or KillStale on one instance discards a timer
    ''' created by another.
    ''' </summary>
    Private Shared mtFinished As System.Windows.Forms.Timer

#End Region

#Region "Search Variables"
    Private msSortBy As String = String.Empty
    Public WriteOnly Property SortBy As String
        Set(value As String)
            msSortBy = value
        End Set
    End Property

    Private mbSortDown As Boolean = True
    Public WriteOnly Property SortDown As Boolean
        Set(value As Boolean)
            mbSortDown = value
        End Set
    End Property

    Private msSearch As String = String.Empty
    Public WriteOnly Property Search As String
        Set(value As String)
            msSearch = value
        End Set
    End Property


    Private msDiaryDatesRange As String = String.Empty
    Public WriteOnly Property DiaryDatesRange As String
        Set(value As String)
            msDiaryDatesRange = value
        End Set
    End Property

    Private msDocumentDatesRange As String = String.Empty
    Public WriteOnly Property DocumentDatesRange As String
        Set(value As String)
            msDocumentDatesRange = value
        End Set
    End Property
    Private msDocumentTypeFilter As String = String.Empty
    Public WriteOnly Property DocumentTypeFilter As String
        Set(value As String)
            msDocumentTypeFilter = value
        End Set
    End Property

    Private msAttachmentsFilter As String = String.Empty
    Public WriteOnly Property AttachmentsFilter As String
        Set(value As String)
            msAttachmentsFilter = value
        End Set
    End Property

    Private msDocClassFilter As String = String.Empty
    Public WriteOnly Property DocClassFilter As String
        Set(value As String)
            msDocClassFilter = value
        End Set
    End Property

    Private msFolderSettingFilter As String = String.Empty
    Public WriteOnly Property FolderSettingFilter As String
        Set(value As String)
            msFolderSettingFilter = value
        End Set
    End Property

    Private msSourceFilter As String = String.Empty
    Public WriteOnly Property SourceFilter As String
        Set(value As String)
            msSourceFilter = value
        End Set
    End Property

    Private msPrecedentFilter As String = String.Empty
    Public WriteOnly Property PrecedentFilter As String
        Set(value As String)
            msPrecedentFilter = value
        End Set
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Written by GetDocumentList on the worker thread; read them once Finished has been raised.
    ''' </summary>
    Public SelectedItem As DocumentListItem = Nothing
    Public oList As List(Of DocumentListItem) = Nothing
    Public oIssues As List(Of DocumentListIssue) = Nothing
    Public nTotal As Integer = 0
#End Region

#Region "GetDocumentList"
    Private Sub GetDocumentList()

        Try

            Dim oMatter As CurrentMatter = New CurrentMatter
            oMatter.GetMatter(msMatterCode)

            Dim ImanageDocs As XmlDocument = Nothing
            Dim oDocsXML As XmlDocument = New XmlDocument
            Dim oDocsXMLTree As XmlElement = Nothing
            ' If the root element cannot be created the method exits. The Finally block still
            ' closes the DB connection and schedules SetFinished, and Success stays False.
            Try
                oDocsXMLTree = oDocsXML.CreateElement("Documents")
            Catch
            End Try
            If oDocsXMLTree Is Nothing Then
                Exit Sub
            End If
            oDocsXML.AppendChild(oDocsXMLTree)

            Try
                ' A matter that fails the check ends the run with Success False. An exception
                ' thrown by the check itself is swallowed, and the run continues.
                If IManageHandler.CheckImanageMatter(oMatter) = False Then
                    Exit Sub
                End If
            Catch
            End Try

            ' A failure reading the matter ID leaves sID empty. Any failure while listing
            ' documents leaves ImanageDocs as Nothing, so no IMDocs element is added.
            Try
                Dim sID As String = String.Empty
                Try
                    sID = oMatter.IMMatter
                Catch
                End Try
                ImanageDocs = IManageHandler.ListIMDocs(sID)
            Catch ex As Exception
            End Try

            If (ImanageDocs IsNot Nothing) Then
                Dim oDocs As Xml.XmlElement = oDocsXML.CreateElement("IMDocs")
                oDocsXMLTree.AppendChild(oDocs)
                ' Only the children of the returned IMDocs node are copied, into a new IMDocs
                ' element. If the returned document has no IMDocs node, the element stays empty.
                If (ImanageDocs IsNot Nothing AndAlso ImanageDocs.SelectSingleNode("IMDocs") IsNot Nothing) Then
                    oDocs.InnerXml = ImanageDocs.SelectSingleNode("IMDocs").InnerXml
                End If
            End If

            Dim oAttr As System.Xml.XmlAttribute = Nothing
            oAttr = oDocsXML.CreateAttribute("matter")
            oAttr.Value = msMatterCode
            oDocsXMLTree.Attributes.SetNamedItem(oAttr)

            ' Zero means no folder, so the attribute is left off.
            If mnDocFolderID <> 0 Then
                oAttr = oDocsXML.CreateAttribute("docfolderid")
                oAttr.Value = mnDocFolderID.ToString
                oDocsXMLTree.Attributes.SetNamedItem(oAttr)
            End If

            If Not String.IsNullOrEmpty(msSearch) Then
                oAttr = oDocsXML.CreateAttribute("search")
                oAttr.Value = msSearch
                oDocsXMLTree.Attributes.SetNamedItem(oAttr)
            End If

            ' sortdesc is only sent together with sortby. It is "1" when mbSortDown is True, which
            ' is the default, and "0" otherwise.
            If Not String.IsNullOrEmpty(msSortBy) Then
                oAttr = oDocsXML.CreateAttribute("sortby")
                oAttr.Value = msSortBy
                oDocsXMLTree.Attributes.SetNamedItem(oAttr)

                oAttr = oDocsXML.CreateAttribute("sortdesc")
                If mbSortDown Then
                    oAttr.Value = "1"
                Else
                    oAttr.Value = "0"
                End If
                oDocsXMLTree.Attributes.SetNamedItem(oAttr)
            End If

            If Not GetFullPage Then
                oAttr = oDocsXML.CreateAttribute("pagenumber")
                oAttr.Value = "1"
                oDocsXMLTree.Attributes.SetNamedItem(oAttr)
                oAttr = oDocsXML.CreateAttribute("pagesize")
                oAttr.Value = "200"
                oDocsXMLTree.Attributes.SetNamedItem(oAttr)
            End If

            ' oResults is the single Filters element, created by whichever non-empty filter comes
            ' first. It therefore appears at most once, and not at all when every filter is empty.
            ' Each filter string is assigned as InnerXml, so malformed XML throws and the run ends
            ' in the outer Catch. For example, a non-empty diary range and source filter give
            ' Filters with DiaryDates then DocumentSources children.
            Dim oResults As System.Xml.XmlElement = Nothing
            Dim oXML As System.Xml.XmlElement

            If Not String.IsNullOrEmpty(msDiaryDatesRange) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("DiaryDates")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msDiaryDatesRange
            End If

            If Not String.IsNullOrEmpty(msDocumentDatesRange) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("DocumentDates")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msDocumentDatesRange
            End If

            If Not String.IsNullOrEmpty(msDocumentTypeFilter) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("Types")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msDocumentTypeFilter
            End If

            If Not String.IsNullOrEmpty(msAttachmentsFilter) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("Attachments")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msAttachmentsFilter
            End If

            If Not String.IsNullOrEmpty(msDocClassFilter) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("DocClasses")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msDocClassFilter
            End If

            If Not String.IsNullOrEmpty(msFolderSettingFilter) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("FolderSetting")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msFolderSettingFilter
            End If

            If Not String.IsNullOrEmpty(msSourceFilter) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("DocumentSources")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msSourceFilter
            End If

            If Not String.IsNullOrEmpty(msPrecedentFilter) Then
                If oResults Is Nothing Then
                    oResults = oDocsXML.CreateElement("Filters")
                    oDocsXMLTree.AppendChild(oResults)
                End If
                oXML = oDocsXML.CreateElement("Names")
                oResults.AppendChild(oXML)
                oXML.InnerXml = msPrecedentFilter
            End If

            ' nTotal and oIssues are reset before the query, so a failed run does not keep values
            ' from an earlier one.
            nTotal = 0
            oIssues = Nothing
            oList = DocumentListItem.GetDocumentList(oMatter, oDocsXML, mnSelectedTrackReference, nTotal, oIssues, SelectedItem)

            ' Reached only when the query returns without an exception.
            Success = True

        Catch ex As Exception

            ' A ThreadAbortException, as raised by KillStale's Abort, is neither logged nor
            ' reported and leaves LastException unchanged.
            If Not TypeOf ex Is System.Threading.ThreadAbortException Then
                Application.LogDebugError(ex, System.Reflection.MethodBase.GetCurrentMethod().Name, String.Empty)
                If Not System.Windows.Application.Current Is Nothing AndAlso Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                    ' Invoke waits until the UI thread has run the handler before LastException is
                    ' set.
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub() Application.ApplicationExceptionHandler(Nothing, ex), Windows.Threading.DispatcherPriority.Background)
                End If
                LastException = ex
            End If

        Finally
            ' Runs on every exit path, including the early Exit Sub returns above.
            Try
                DBCode.CloseDBConnection()
            Catch
            End Try
            If Not System.Windows.Application.Current Is Nothing AndAlso Not System.Windows.Application.Current.Dispatcher Is Nothing Then
                ' SetFinished has to run on the UI thread, because a Windows Forms timer raises
                ' Tick on the thread that created it.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub() SetFinished(), Windows.Threading.DispatcherPriority.Background)
            End If
        End Try

    End Sub
#End Region

#Region "IThreadedData"
    Public Event Finished() Implements IThreadedData.Finished

    ''' <summary>
    ''' Replaces any existing timer with a new 10 ms timer, but only while moThread is still set.
    ''' After KillStale or Dispose clears moThread, no timer starts and Finished is never raised.
    ''' </summary>
    Sub SetFinished() Implements IThreadedData.SetFinished
        If Not mtFinished Is Nothing Then
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If
        If Not moThread Is Nothing Then
            mtFinished = New System.Windows.Forms.Timer()
            AddHandler mtFinished.Tick, AddressOf mtFinished_Tick
            mtFinished.Interval = 10
            mtFinished.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs once: the timer is torn down before Finished is raised. Handlers therefore run in a
    ''' later UI message, not inside the dispatcher call made by GetDocumentList.
    ''' </summary>
    Private Sub mtFinished_Tick(sender As Object, e As EventArgs)

        Windows.Input.Mouse.OverrideCursor = Nothing

        If Not mtFinished Is Nothing Then
            RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
            Try
                mtFinished.Stop()
            Catch
            End Try
            Try
                mtFinished.Dispose()
            Catch
            End Try
            mtFinished = Nothing
        End If

        RaiseEvent Finished()

    End Sub

    ''' <summary>
    ''' Shows the wait cursor, which mtFinished_Tick or Dispose clears. SetApartmentState only works
    ''' before a thread starts, so Start can succeed only once per instance.
    ''' </summary>
    Public Sub Start() Implements IThreadedData.Start
        Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait
        moThread.SetApartmentState(ApartmentState.STA)
        moThread.Start()
    End Sub

    Private _ex As Exception
    ''' <summary>
    ''' Set only when GetDocumentList fails with an exception other than ThreadAbortException.
    ''' </summary>
    Public Property LastException As Exception Implements IThreadedData.ex
        Get
            Return _ex
        End Get
        Set(value As Exception)
            _ex = value
        End Set
    End Property

    Private _Success As Boolean
    Public Property Success As Boolean Implements IThreadedData.Success
        Get
            Return _Success
        End Get
        Set(value As Boolean)
            _Success = value
        End Set
    End Property
#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Clears the wait cursor and drops the thread reference, which also stops SetFinished from
        ' starting a timer. The shared timer is stopped and disposed so a pending Finished is not
        ' raised.
        If Not Me.disposedValue Then
            If disposing Then
                Windows.Input.Mouse.OverrideCursor = Nothing
                If Not moThread Is Nothing Then
                    moThread = Nothing
                End If
                If Not mtFinished Is Nothing Then
                    RemoveHandler mtFinished.Tick, AddressOf mtFinished_Tick
                    Try
                        mtFinished.Stop()
                    Catch
                    End Try
                    Try
                        mtFinished.Dispose()
                    Catch
                    End Try
                    mtFinished = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
