' Builds the list of user-configurable screen controls by scanning XAML page and dialog files for
' named elements and merging that scan with the control rows stored in the database. ControlList
' drives the flow. It can call ProcessFile for each file; ProcessFile finds the top-level layout
' elements and hands them to the recursive GetAllMyControls, which uses GetNodeName to read each
' element's name. The scanned list is sorted with KCTLComparer and then walked in step with the
' rows from LoadControlMaster, so both sides must share the same form-then-control order. Save
' writes one item through SaveControlMaster and reads back its ID and form friendly name.
Imports KHNetworkSecurity

''' <summary>
''' Each instance is one control on one form, keyed by form file name plus control name; ID stays 0
''' until a save or a matching stored row supplies it.
''' </summary>
Public Class EvlavelControlItem
    ''' <summary>
    ''' unique db int primary key
    ''' </summary>
    Public Property ID As Integer


    ''' <summary>
    ''' this is the filename found during file scan
    ''' </summary>
    Public Property FileName As String

    ''' <summary>
    ''' this is the control found during control scan
    ''' </summary>
    Public Property ControlName As String

    ''' <summary>
    ''' Contains the user-assigned friendly name to display
    ''' </summary>
    Public Property FriendlyName As String


    ''' <summary>
    ''' indicates if this in user-configurable
    ''' </summary>
    Public Property IsConfigurable As Boolean = False


    ''' <summary>
    ''' contains string value to tell how to disable this itme
    ''' </summary>
    Public Property DisableMode As String

    ''' <summary>
    ''' contains string value to tell what change was made to this record
    ''' </summary>
    Public Property UpdateStatus As String


    ''' <summary>
    ''' contains friendly form name
    ''' </summary>
    Public Property FormFriendlyName As String


    ''' <summary>
    ''' indicates if the form has a friendly name
    ''' </summary>
    Public Property HasFormFriendlyName As Boolean

    ''' <summary>
    ''' builds a list of controls currently found in the code files and the saved list
    ''' </summary>
    Public Shared Function ControlList() As List(Of EvlavelControlItem)
        ' This flag decides whether the XAML folders are scanned and whether stored rows missing
        ' from the scan are marked deleted; when it is False, oFileList stays empty and the result
        ' comes only from stored rows.
        Dim bDoDelete As Boolean = False
        Dim oFileList As List(Of EvlavelControlItem) = New List(Of EvlavelControlItem)

        ' Both names are lowercased before comparing, so the match is case-insensitive; any other
        ' server or database leaves bDoDelete False.
        If DBCode.moKHD.EvlavelServer.ToLower = "khdata2" Then
            If DBCode.moKHD.EvlavelDatabase.ToLower = "evlavelmaster" Then
                bDoDelete = True
            End If
        End If


        If bDoDelete = True Then
            ' All .xaml files in the pages tree and its subfolders are scanned, and each file adds
            ' its named controls to the shared oFileList.
            Dim sFiles = NetworkSecurity.DirectoryGetFiles("C:\GitSC\Framework\DorreRa\Pages", "*.xaml", System.IO.SearchOption.AllDirectories)

            For Each sFile As String In sFiles
                ProcessFile(oFileList, sFile)
            Next

            ' Dialogs are appended to the same list, so pages and dialogs are merged as one set.
            Dim sFiles2 = NetworkSecurity.DirectoryGetFiles("C:\GitSC\Framework\DorreRa\Dialogs", "*.xaml", System.IO.SearchOption.AllDirectories)

            For Each sFile As String In sFiles2
                ProcessFile(oFileList, sFile)
            Next

            ' The merge below walks this list and the stored rows with two pointers, so the list
            ' must be in KCTLComparer order (file name, then control name, both lowercased);
            ' unsorted input would make matching rows look new or deleted.
            oFileList.Sort(New KCTLComparer)
        End If

        ' If no stored table comes back, this scanned list is returned as is, with every item
        ' still unsaved, ID 0 and status *NEW*.
        Dim oResult2 As List(Of EvlavelControlItem) = oFileList
        Dim oList As DataSet = Nothing

        Try
            ' Any load failure is swallowed and leaves oList Nothing, which skips the merge.
            oList = DBCode.FillDataSetWithoutTransactionStayConnected("LoadControlMaster")
        Catch ex As Exception
            'pass
        End Try

        If oList IsNot Nothing Then
            If oList.Tables IsNot Nothing Then
                If oList.Tables.Count > 0 Then
                    ' now run a compare merge bringing these together
                    oResult2 = New List(Of EvlavelControlItem)
                    ' This is a sorted merge: nIndex1 walks the scanned list and nIndex2 walks the
                    ' rows of the first table, and each pass advances one or both; the rows are
                    ' assumed to come back in the same order KCTLComparer produces.
                    Dim nFileCount As Integer = oFileList.Count
                    Dim nMatchCount As Integer = oList.Tables(0).Rows.Count
                    Dim nIndex1 As Integer = 0      ' pointer into nFileCount
                    Dim nIndex2 As Integer = 0      ' pointer into nMatchCount

                    ' The loop runs until both sides are used up; Select Case True takes the first
                    ' true case, so the two exhaustion checks are tested before any comparison
                    ' touches an out-of-range index.
                    While nIndex1 < nFileCount Or nIndex2 < nMatchCount
                        Select Case True
                            Case nIndex2 >= nMatchCount     ' file is not in list, add to 3
                                ' Once the stored rows run out, every remaining scanned control is
                                ' new: Save inserts it with ID 0 and fills in its new ID before it
                                ' joins the result.
                                oFileList(nIndex1).Save()
                                oResult2.Add(oFileList(nIndex1))
                                nIndex1 += 1
                            Case nIndex1 >= nFileCount     ' list item is not in file list, so it was deleted
                                ' Only stored rows remain here, for example when bDoDelete is
                                ' False and the scan list is empty, so the row is rebuilt into an
                                ' item.
                                Dim oControlItem As EvlavelControlItem = New EvlavelControlItem

                                With oList.Tables(0).Rows(nIndex2)
                                    oControlItem.ID = CInt(.Item("id"))
                                    oControlItem.FileName = CStr(.Item("FormName"))
                                    oControlItem.FormFriendlyName = CStr(.Item("FormFriendlyName"))

                                    ' Any nonzero value counts as True; the same rule applies to
                                    ' IsConfigurable below.
                                    If .Item("HasFormFriendlyName") = 0 Then
                                        oControlItem.HasFormFriendlyName = False
                                    Else
                                        oControlItem.HasFormFriendlyName = True
                                    End If

                                    oControlItem.ControlName = CStr(.Item("ControlName"))

                                    ' With scanning active, a row with no scanned match means the
                                    ' control is gone from the XAML, so its settings are blanked
                                    ' and Save stores it with the deleted flag set.
                                    If bDoDelete = True Then
                                        oControlItem.FriendlyName = ""
                                        oControlItem.DisableMode = ""
                                        oControlItem.IsConfigurable = False
                                        oControlItem.UpdateStatus = "*DELETED*"


                                        oControlItem.Save()
                                    Else
                                        ' Without scanning, the stored settings are kept and the
                                        ' numeric DisableMode is turned back into the text that
                                        ' Save expects.
                                        oControlItem.FriendlyName = CStr(.Item("FriendlyName"))


                                        If .Item("IsConfigurable") = 0 Then
                                            oControlItem.IsConfigurable = False
                                        Else
                                            oControlItem.IsConfigurable = True
                                        End If

                                        Dim oDisableMode As Object = .Item("DisableMode")

                                        ' Codes 0, 1 and 2 map to Disable, Hide and Collapse; any
                                        ' other value leaves DisableMode Nothing, which Save would
                                        ' store as 0.
                                        If oDisableMode = 0 Then
                                            oControlItem.DisableMode = "Disable"
                                        ElseIf oDisableMode = 1 Then
                                            oControlItem.DisableMode = "Hide"
                                        ElseIf oDisableMode = 2 Then
                                            oControlItem.DisableMode = "Collapse"
                                        End If
                                    End If
                                End With


                                ' Deleted rows are returned so callers can see them; otherwise
                                ' only configurable rows are returned, so a non-configurable
                                ' stored control drops out of the list.
                                If bDoDelete = True Then
                                    oResult2.Add(oControlItem)
                                Else
                                    If oControlItem.IsConfigurable Then oResult2.Add(oControlItem)
                                End If

                                nIndex2 += 1
                            Case Else
                                ' Both sides are present here, so the current scanned item and the
                                ' current row are compared, first on form file name, then on
                                ' control name, all lowercased to match KCTLComparer.
                                Dim sFile1 As String = oFileList(nIndex1).FileName
                                Dim sFile2 As String = oFileList(nIndex1).ControlName
                                Dim nLastID As Integer
                                Dim sLastFileName As String
                                Dim sLastControlName As String
                                Dim sLastFriendlyName As String
                                Dim sLastFormFriendlyName As String
                                Dim bLastHasFormFriendlyName As Boolean
                                Dim bLastIsConfigurable As Boolean
                                Dim sLastDisableName As String

                                With oList.Tables(0).Rows(nIndex2)
                                    nLastID = CInt(.Item("id"))
                                    sLastFileName = CStr(.Item("FormName"))
                                    sLastControlName = CStr(.Item("ControlName"))
                                    sLastFriendlyName = CStr(.Item("FriendlyName"))
                                    sLastFormFriendlyName = CStr(.Item("FormFriendlyName"))

                                    If .Item("HasFormFriendlyName") = 0 Then
                                        bLastHasFormFriendlyName = False
                                    Else
                                        bLastHasFormFriendlyName = True
                                    End If

                                    If .Item("IsConfigurable") = 0 Then
                                        bLastIsConfigurable = False
                                    Else
                                        bLastIsConfigurable = True
                                    End If

                                    ' Disable mode text is decoded only for configurable rows;
                                    ' non-configurable rows carry an empty mode.
                                    sLastDisableName = ""

                                    If bLastIsConfigurable Then
                                        Dim oDisableMode As Object = .Item("DisableMode")

                                        If oDisableMode = 0 Then
                                            sLastDisableName = "Disable"
                                        ElseIf oDisableMode = 1 Then
                                            sLastDisableName = "Hide"
                                        ElseIf oDisableMode = 2 Then
                                            sLastDisableName = "Collapse"
                                        End If
                                    End If

                                End With


                                Select Case True
                                    ' The scanned file sorts before the row's form, so this
                                    ' scanned control has no stored row and is saved as new.
                                    Case sFile1.ToLower < sLastFileName.ToLower
                                        oFileList(nIndex1).Save()
                                        oResult2.Add(oFileList(nIndex1))
                                        nIndex1 += 1
                                    Case sFile1.ToLower > sLastFileName.ToLower         ' no entries in list for sFile1
                                        ' The row's form sorts before the scanned file, so no
                                        ' scanned control matches this row; it is handled like the
                                        ' exhausted-scan case above, deleted or passed through
                                        ' depending on bDoDelete.
                                        Dim oControlItem As New EvlavelControlItem
                                        oControlItem.ID = nLastID

                                        oControlItem.FileName = sLastFileName
                                        oControlItem.FormFriendlyName = sLastFormFriendlyName
                                        oControlItem.HasFormFriendlyName = bLastHasFormFriendlyName
                                        oControlItem.ControlName = sLastControlName
                                        If bDoDelete = True Then
                                            oControlItem.FriendlyName = ""
                                            oControlItem.DisableMode = ""
                                            oControlItem.IsConfigurable = False
                                            oControlItem.UpdateStatus = "*DELETED*"


                                            oControlItem.Save()
                                        Else
                                            oControlItem.FriendlyName = sLastFriendlyName
                                            oControlItem.DisableMode = sLastDisableName
                                            oControlItem.IsConfigurable = bLastIsConfigurable
                                        End If
                                        If bDoDelete = True Then
                                            oResult2.Add(oControlItem)
                                        Else
                                            If oControlItem.IsConfigurable Then oResult2.Add(oControlItem)
                                        End If

                                        nIndex2 += 1
                                    Case sFile1.ToLower = sLastFileName.ToLower
                                        ' The form is the same on both sides, so the control names
                                        ' decide; for example, scanned btnSave against stored
                                        ' btnCancel means btnCancel has no scanned match and is
                                        ' handled first.
                                        Select Case True
                                            Case sFile2.ToLower < sLastControlName.ToLower   ' control not found in list, save to done
                                                oFileList(nIndex1).Save()
                                                oResult2.Add(oFileList(nIndex1))
                                                nIndex1 += 1
                                            Case sFile2.ToLower > sLastControlName.ToLower   ' control in list, but not found in file, this one was deleted
                                                Dim oControlItem As New EvlavelControlItem
                                                oControlItem.ID = nLastID

                                                oControlItem.FileName = sLastFileName
                                                oControlItem.FormFriendlyName = sLastFormFriendlyName
                                                oControlItem.HasFormFriendlyName = bLastHasFormFriendlyName
                                                oControlItem.ControlName = sLastControlName
                                                If bDoDelete = True Then
                                                    oControlItem.FriendlyName = ""
                                                    oControlItem.DisableMode = ""
                                                    oControlItem.IsConfigurable = False
                                                    oControlItem.UpdateStatus = "*DELETED*"


                                                    oControlItem.Save()
                                                Else
                                                    oControlItem.FriendlyName = sLastFriendlyName
                                                    oControlItem.DisableMode = sLastDisableName
                                                    oControlItem.IsConfigurable = bLastIsConfigurable
                                                End If

                                                If bDoDelete = True Then
                                                    oResult2.Add(oControlItem)
                                                Else
                                                    If oControlItem.IsConfigurable Then oResult2.Add(oControlItem)
                                                End If

                                                nIndex2 += 1
                                            Case Else
                                                ' matching file (FormName), ControlName
                                                With oFileList(nIndex1)
                                                    ' A match keeps the scanned item but takes the
                                                    ' stored ID and settings and clears the *NEW*
                                                    ' status; nothing is saved for an unchanged control.
                                                    .ID = nLastID
                                                    .FriendlyName = sLastFriendlyName
                                                    .IsConfigurable = bLastIsConfigurable
                                                    .DisableMode = sLastDisableName
                                                    .FormFriendlyName = sLastFormFriendlyName
                                                    .HasFormFriendlyName = bLastHasFormFriendlyName
                                                    .UpdateStatus = ""
                                                End With

                                                ' Both pointers advance, since this pair is fully
                                                ' consumed.
                                                oResult2.Add(oFileList(nIndex1))
                                                nIndex1 += 1
                                                nIndex2 += 1
                                        End Select
                                End Select
                        End Select
                    End While
                End If
            End If

            ' The dataset is released after the merge; the returned items were filled from its
            ' values and do not refer to it.
            oList.Dispose()

            oList = Nothing
        End If

        ' Returns the merged list in merge order, or the unmerged scan when no stored table was
        ' available.
        Return oResult2
    End Function

    ''' <summary>
    ''' reads the next file and collects the list of controls found inside
    ''' </summary>
    Private Shared Sub ProcessFile(oResult As List(Of EvlavelControlItem), sXAML As String)
        ' oOwner is the document's root element; it starts as Nothing and is set by the first
        ' element child found below.
        Dim oOwner As System.Xml.XmlElement = Nothing
        Dim oXMLDom As System.Xml.XmlDocument                                       ' holds xaml file contents in xml format
        Dim sFileName As String                                                     ' stores the filename of the xaml file we are processing

        ' The form name is the text between the last backslash and the first dot after it; for
        ' example, a path ending in \Orders\OrderEntry.xaml gives OrderEntry, which is the name
        ' merged against the stored FormName.
        sFileName = sXAML.Substring(sXAML.LastIndexOf("\") + 1)                    ' removes path characters, leaving only filename with extension
        sFileName = sFileName.Substring(0, sFileName.IndexOf("."))                  ' removes extension leaving only the filename

        oXMLDom = New System.Xml.XmlDocument
        ' Load parses the file as plain XML, so a malformed file throws out of ProcessFile and out
        ' of ControlList.
        oXMLDom.Load(sXAML)                                                         ' load file contents into xmlDOM

        ' The first element child of the document is the root, which skips a declaration or
        ' comment that may come before it.
        For Each xChild As System.Xml.XmlNode In oXMLDom.ChildNodes               ' searching for a UserControl node
            oOwner = TryCast(xChild, System.Xml.XmlElement)
            If oOwner IsNot Nothing Then Exit For                                   ' if we find a UserControl then we can stop looking
        Next

        ' Only the root's direct children are examined; the root element itself is never added as
        ' a control.
        For Each oChild As Object In oOwner.ChildNodes                          ' load grid then wrapped in ScrollViewer into xmlDOM()

            If TypeOf (oChild) Is Xml.XmlElement = True Then
                Dim sName As String = ""

                Try
                    sName = CStr(oChild.Name)

                Catch
                    'pass
                End Try

                ' Property elements such as data contexts, resources and backgrounds are skipped;
                ' only Grid, dxb:BarManager and ScrollViewer children are scanned, and any other
                ' top-level element is ignored entirely.
                Select Case sName
                    Case "UserControl.DataContext"
                        'do nothing

                    Case "UserControl.Resources"
                        'do nothing

                    Case "Window.Background"
                        'do nothing

                    Case "Window.DataContext"
                        'do nothing

                    Case "Window.Resources"
                        'do nothing

                    Case "Grid", "dxb:BarManager", "ScrollViewer"
                        ' Each chosen layout element starts a recursive walk that appends to the
                        ' shared list.
                        GetAllMyControls(oResult, sFileName, CType(oChild, System.Xml.XmlElement))
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' iterates all xaml and adds them to list
    ''' </summary>
    Private Shared Sub GetAllMyControls(oResult As List(Of EvlavelControlItem), sFileName As String, oOwner As System.Xml.XmlElement)
        Dim sName As String
        Dim sNodeName As String
        Dim bItemComplete As Boolean
        Dim oItem As EvlavelControlItem

        ' Non-element children arrive as Nothing from the TryCast in the recursion and are skipped
        ' here.
        If oOwner IsNot Nothing Then
            sName = ""          ' ControlName (Telerik may name it something special)
            sNodeName = ""      ' xaml Node name
            bItemComplete = False

            Try
                ' Only elements with an x:Name or Name attribute are recorded; unnamed ones are
                ' not added but are still descended into.
                sName = GetNodeName(oOwner)
            Catch
                'ignore
            End Try

            If String.IsNullOrEmpty(sName) = False Then
                Try
                    sNodeName = oOwner.Name             ' Checking Actual xaml Node name this overrides the RENTARA namespace
                Catch
                    'ignore
                End Try


                ' The node name, not the control name, decides whether to stop descending: listed
                ' kinds are treated as leaves whose children are not scanned.
                If sNodeName = "TextBox" Then
                    bItemComplete = True
                ElseIf sNodeName = "TextBlock" Then
                    bItemComplete = True
                ElseIf sNodeName = "TextEdit" Then
                    bItemComplete = True
                ElseIf sNodeName = "Label" Then
                    bItemComplete = True
                ElseIf sNodeName = "CheckBox" Then
                    bItemComplete = True
                ElseIf sNodeName = "RadioButton" Then
                    bItemComplete = True
                ElseIf sNodeName = "Button" Then
                    bItemComplete = True
                ElseIf sNodeName = "ComboBox" Then
                    bItemComplete = True
                ElseIf sNodeName.IndexOf(":LookUpEdit") > -1 Then
                    bItemComplete = True
                End If

                If bItemComplete = False Then
                    ' These checks need the namespace prefix at position 0, so any element from
                    ' these prefixes is a leaf.
                    If sNodeName.IndexOf("KHButtons:") = 0 Then
                        bItemComplete = True
                    ElseIf sNodeName.IndexOf("DorreRa:") = 0 Then
                        bItemComplete = True
                    ElseIf sNodeName.IndexOf("local:") = 0 Then
                        'debugger just getting rid of custom stuff
                        bItemComplete = True
                    ElseIf sNodeName.IndexOf("KHWPFMatSearch:") = 0 Then
                        bItemComplete = True
                    ElseIf sNodeName.IndexOf("dxe:") = 0 Then
                        bItemComplete = True
                    ElseIf sNodeName.IndexOf("dxg:") = 0 Then
                        bItemComplete = True
                    End If
                End If



                ' Every named element is added, leaf or not; for example, a named Grid is added
                ' and its children are then scanned too, while a named Button is added and its
                ' content is skipped.
                oItem = New EvlavelControlItem
                oItem.ID = 0
                oItem.FileName = sFileName
                oItem.ControlName = sName
                oItem.DisableMode = ""
                oItem.IsConfigurable = False
                oItem.FriendlyName = ""
                ' *NEW* marks items not yet matched to a stored row; the merge clears it on a
                ' match, and Save treats it as not deleted.
                oItem.UpdateStatus = "*NEW*"

                oResult.Add(oItem)
            End If

            ' Unnamed elements always reach this point with bItemComplete False, so their named
            ' descendants are still found.
            If bItemComplete = False Then
                For Each oChild As Object In oOwner.ChildNodes
                    Dim xChild As Xml.XmlElement = TryCast(oChild, Xml.XmlElement)
                    GetAllMyControls(oResult, sFileName, xChild)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Knowing that some XAML strings maybe tricky, a custom method for retrieving node name
    ''' </summary>
    Private Shared Function GetNodeName(oNode As System.Xml.XmlElement) As String
        ' GetNamedItem matches the qualified name as written, so the attribute must use the x
        ' prefix literally; x:Name wins when both are present.
        Dim oAttribute As System.Xml.XmlAttribute = CType(oNode.Attributes.GetNamedItem("x:Name"), System.Xml.XmlAttribute)
        Dim sResult As String

        If oAttribute Is Nothing Then
            oAttribute = CType(oNode.Attributes.GetNamedItem("Name"), System.Xml.XmlAttribute)
        End If

        ' Returns an empty string, never Nothing, when no name attribute exists, and the caller
        ' treats that as unnamed.
        If oAttribute Is Nothing Then
            sResult = ""
        Else
            sResult = oAttribute.Value
        End If

        Return sResult
    End Function

    ''' <summary>
    ''' Saves this EvlavelControlItem to the db
    ''' </summary>
    Public Sub Save()
        Dim sDisableMode As String
        Dim sIsConfigurable As String
        Dim sIsDeleted As String

        ' Only the *DELETED* status sets the deleted flag; *NEW* and an empty status both store 0.
        Select Case UpdateStatus
            Case "*DELETED*"
                sIsDeleted = "1"
            Case Else
                sIsDeleted = "0"
        End Select

        ' Text modes become stored codes: Collapse is 2, Hide is 1, and Disable, empty or Nothing
        ' are all 0. For example, a configurable Hide item that is not deleted sends
        ' IsConfigurable 1, DisableMode 1 and IsDeleted 0.
        Select Case DisableMode
            Case "Collapse"
                sDisableMode = "2"
            Case "Hide"
                sDisableMode = "1"
            Case Else
                sDisableMode = "0"
        End Select

        If IsConfigurable = True Then
            sIsConfigurable = "1"
        Else
            sIsConfigurable = "0"
        End If

        ' FriendlyName is set to an empty string before sending, and the item itself keeps that
        ' value.
        If FriendlyName Is Nothing Then FriendlyName = ""

        Dim oDs As DataSet = Nothing
        Try
            ' All arguments go as strings with ID first; an ID of 0 is how new items are sent, and
            ' the returned NewID replaces it.
            oDs = DBCode.FillDataSetStayConnected("SaveControlMaster", ID.ToString, FileName, ControlName, FriendlyName, sIsConfigurable, sDisableMode, sIsDeleted)
        Catch ex As Exception
            ' Every failure exit in this method sets ID to 0, so callers can tell an unsaved item
            ' by its ID; FormFriendlyName is left unchanged on those exits.
            ID = 0
            Exit Sub
        End Try

        If oDs Is Nothing Then
            ID = 0
            Exit Sub
        End If

        ' Each of these checks disposes the result and exits before any row is read, covering a
        ' missing table set, no tables, no row collection and no rows.
        If oDs.Tables Is Nothing Then
            Try
                oDs.Dispose()
            Catch
                'pass
            End Try

            oDs = Nothing

            ID = 0
            Exit Sub
        End If

        If oDs.Tables.Count = 0 Then
            Try
                oDs.Dispose()
            Catch
                'pass
            End Try

            oDs = Nothing

            ID = 0
            Exit Sub
        End If

        If oDs.Tables(0).Rows Is Nothing Then
            Try
                oDs.Dispose()
            Catch
                'pass
            End Try

            oDs = Nothing

            ID = 0
            Exit Sub
        End If

        If oDs.Tables(0).Rows.Count = 0 Then
            Try
                oDs.Dispose()
            Catch
                'pass
            End Try

            oDs = Nothing

            ID = 0
            Exit Sub
        End If

        Dim nID As Integer
        Dim sFFName As String

        sFFName = ""

        Try
            ' A missing or unconvertible NewID also ends with ID 0, but unlike the earlier exits,
            ' FormFriendlyName is still updated.
            nID = CInt(oDs.Tables(0).Rows(0).Item("NewID"))
        Catch
            nID = 0
        End Try

        Try
            sFFName = CStr(oDs.Tables(0).Rows(0).Item("FormFriendlyName"))
        Catch
            ' If the column cannot be read, FormFriendlyName becomes the text 0.
            sFFName = CStr(0)
        End Try

        Try
            oDs.Dispose()
        Catch
            'pass
        End Try

        oDs = Nothing

        ' The item takes the returned ID and form friendly name only after the dataset is
        ' disposed.
        ID = nID
        FormFriendlyName = sFFName
    End Sub

End Class
