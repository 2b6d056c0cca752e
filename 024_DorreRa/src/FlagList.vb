''' <summary>
''' Caches the action flags loaded by the FlagGetDetails statement, keyed by flag number, each with
''' a packed application image. IndexedFlags loads on first access and stores the dictionary in a
''' shared field only when a data set came back. AllFlags builds its list from that dictionary and
''' caches the list only once the dictionary is cached. FlagDescription and FlagImage look up a flag
''' and give an empty string or Nothing when it is absent. Creating an instance only forces the
''' first load.
''' </summary>
Public Class FlagList

    ''' <summary>
    ''' List form of the cached flags. It is set only after mdFlags has been set.
    ''' </summary>
    Private Shared mlFlags As List(Of FlagListItem)

    Private Shared mdFlags As Dictionary(Of Integer, FlagListItem) = Nothing

    Public Sub New()
        Dim oFlags As List(Of FlagListItem) = AllFlags
    End Sub

    Public Shared ReadOnly Property AllFlags() As List(Of FlagListItem)
        Get
            If Not mlFlags Is Nothing Then
                Return mlFlags
            End If
            Dim oFlagList As List(Of FlagListItem) = IndexedFlags.Values.ToList
            ' When mdFlags is still Nothing after a failed load, the list, possibly empty, is
            ' returned but not stored, so a later call can pick up a successful load.
            If Not mdFlags Is Nothing Then
                mlFlags = oFlagList
            End If
            Return oFlagList
        End Get
    End Property

    Private Shared ReadOnly Property IndexedFlags() As Dictionary(Of Integer, FlagListItem)
        Get
            If Not mdFlags Is Nothing Then
                Return mdFlags
            End If

            ' Filled locally and published only once complete; a failed load is not cached and is
            ' retried on the next access.
            Dim oFlags As New Dictionary(Of Integer, FlagListItem)

            Dim odsFlags As DataSet = Nothing
            ' Load errors are swallowed, leaving the cache unset.
            Try
                odsFlags = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FlagGetDetails"), True)
            Catch
            End Try
            ' A data set with no tables or no rows still reaches the store step below. That caches
            ' an empty dictionary, which is never reloaded.
            If Not odsFlags Is Nothing Then
                If Not odsFlags.Tables Is Nothing Then
                    If odsFlags.Tables.Count > 0 Then
                        If Not odsFlags.Tables(0).Rows Is Nothing Then
                            If odsFlags.Tables(0).Rows.Count > 0 Then
                                For Each oRow As DataRow In odsFlags.Tables(0).Rows
                                    ' A row with a null Description or a repeated ActionFlagID is
                                    ' passed over, so the other flags still load.
                                    If IsDBNull(oRow("Description")) OrElse oFlags.ContainsKey(CInt(oRow("ActionFlagID"))) Then Continue For
                                    Dim oFlag As New FlagListItem
                                    oFlag.Flag = CInt(oRow("ActionFlagID"))
                                    oFlag.Description = CStr(oRow("Description"))
                                    ' The image comes from an application resource named by the
                                    ' flag number; for example, flag 3 maps to
                                    ' Images/Tasks/Flags/3.png.
                                    Dim sUriPath As String = "pack://application:,,,/Images/Tasks/Flags/" & oFlag.Flag.ToString & ".png"
                                    Dim oUri As System.Uri = Nothing
                                    Try
                                        oUri = New System.Uri(sUriPath, UriKind.RelativeOrAbsolute)
                                    Catch
                                    End Try
                                    ' A flag is added only when both its Uri and its BitmapImage
                                    ' were created; otherwise it is missing from the dictionary
                                    ' entirely. Errors in the separate init steps are ignored, and
                                    ' the flag is still added with that image.
                                    If Not oUri Is Nothing Then
                                        Dim oImage As System.Windows.Media.Imaging.BitmapImage = Nothing
                                        Try
                                            oImage = New System.Windows.Media.Imaging.BitmapImage
                                        Catch ex As Exception
                                            'For some reason and probably another rubbish design decision by Microsoft this object can throw a First Chance Exception, even when no exception truly exists and is handled gracefully.
                                        End Try
                                        If Not oImage Is Nothing Then
                                            Try
                                                oImage.BeginInit()
                                            Catch
                                            End Try
                                            Try
                                                oImage.UriSource = oUri
                                            Catch
                                            End Try
                                            Try
                                                oImage.EndInit()
                                            Catch
                                            End Try
                                            Try
                                                ' Freezing lets the one shared image instance be
                                                ' handed to callers on any thread.
                                                If oImage.CanFreeze Then
                                                    oImage.Freeze()
                                                End If
                                            Catch
                                            End Try
                                            oFlag.FlagImage = oImage
                                            oFlags.Add(oFlag.Flag, oFlag)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                Try
                    odsFlags.Dispose()
                Catch
                End Try
                odsFlags = Nothing
                mdFlags = oFlags
            End If

            Return oFlags

        End Get
    End Property

    Public Shared ReadOnly Property FlagDescription(ByVal nFlag As Integer) As String
        Get
            Dim sDescription As String = String.Empty
            ' Each use of IndexedFlags here can start the load again while nothing is cached, and
            ' this lookup uses it twice.
            If IndexedFlags.ContainsKey(nFlag) Then
                Try
                    sDescription = IndexedFlags.Item(nFlag).Description
                Catch
                End Try
            End If
            Return sDescription
        End Get
    End Property

    Public Shared ReadOnly Property FlagImage(ByVal nFlag As Integer) As System.Windows.Media.ImageSource
        Get
            Dim oImage As System.Windows.Media.ImageSource = Nothing
            ' Gives Nothing for an unknown flag, including one left out during loading.
            If IndexedFlags.ContainsKey(nFlag) Then
                Try
                    oImage = IndexedFlags.Item(nFlag).FlagImage
                Catch
                End Try
            End If
            Return oImage
        End Get
    End Property

End Class
