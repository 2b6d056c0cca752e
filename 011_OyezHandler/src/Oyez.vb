' Drives a late-bound COM forms application to either fill a template and save the result, or read
' back every field on every page. Both public methods follow the same sequence: create an instance
' from the type resolved in the constructor, load the template, count the pages, then select each
' page and walk its comma-separated list of field indices, mapping each index to a label. Values
' reach the caller only through the GetField and ListField events, which are raised synchronously
' inside those loops. Nearly every COM call sits in its own Try, so a failure skips that step
' instead of aborting, and the exit paths try to exit and release the COM object.
Imports System.IO
Imports System.Runtime.InteropServices
Public Class Oyez
    ''' <summary>
    ''' Set once, in the constructor. If the ProgID is not registered this is Nothing, so
    ''' CreateInstance throws and both methods return early.
    ''' </summary>
    Private moType As Type
    ''' <summary>
    ''' Handlers fill sValue by reference. Leaving it empty means the field keeps its template
    ''' value.
    ''' </summary>
    Public Event GetField(ByVal sFieldName As String, ByVal nPageNumber As Integer, ByRef sValue As String)
    ''' <summary>
    ''' Raised once for each field that is read, carrying the value as it stands in the loaded
    ''' template.
    ''' </summary>
    Public Event ListField(ByVal sFieldName As String, ByVal sFieldValue As String, ByVal nPageNumber As Integer)

    ''' <summary>
    ''' Returns True only when store returned without error and sSaveTo exists afterwards. When
    ''' bOverwriteExisting is False, an existing target makes it return False before the template is
    ''' loaded.
    ''' </summary>
    Public Function FillOyezForm(ByVal sTemplatePath As String, ByVal sSaveTo As String, ByVal bOverwriteExisting As Boolean) As Boolean
        Dim oOyez As Object = Nothing
        Try
            oOyez = Activator.CreateInstance(moType)
        Catch
            Return False
        End Try

        If oOyez Is Nothing Then Return False

        If bOverwriteExisting Then
            Try
                ' The comparison is trimmed and case-insensitive, so saving over the template
                ' itself does not delete the template before it is loaded.
                If File.Exists(sSaveTo) AndAlso sTemplatePath.ToUpper.Trim <> sSaveTo.ToUpper.Trim Then
                    Try
                        ' Clears attributes such as read-only so that Delete can succeed. A
                        ' failure here is ignored, and Delete is still attempted.
                        File.SetAttributes(sSaveTo, FileAttributes.Normal)
                    Catch
                    End Try
                    File.Delete(sSaveTo)
                    ' A stale file must not survive, because success is finally judged also by
                    ' whether the save path exists.
                    If File.Exists(sSaveTo) Then
                        'we could not remove a file
                        Try
                            Marshal.FinalReleaseComObject(oOyez)
                        Catch
                        End Try
                        oOyez = Nothing


                        Return False
                    End If
                End If
            Catch
                ' Any exception while checking or deleting the target counts as failure. The
                ' instance is released because it was created before the check.
                Try
                    Try
                        Marshal.FinalReleaseComObject(oOyez)
                    Catch
                    End Try
                    oOyez = Nothing
                Catch
                End Try
                Return False
            End Try

        Else
            Try
                ' When not overwriting, any file already at the target blocks the whole fill.
                If File.Exists(sSaveTo) Then
                    Try
                        Marshal.FinalReleaseComObject(oOyez)
                    Catch
                    End Try
                    oOyez = Nothing


                    Return False
                End If
            Catch
                Try
                    Try
                        Marshal.FinalReleaseComObject(oOyez)
                    Catch
                    End Try
                Catch
                End Try
                Return False
            End Try
        End If

        Try
            ' A failed load leads to exit, release and a False result. The inner Try blocks only
            ' guard each cleanup call.
            oOyez.load(sTemplatePath)
        Catch
            Try
                Try
                    oOyez.exit()
                Catch
                End Try
                Try
                    Marshal.FinalReleaseComObject(oOyez)
                Catch
                End Try
                oOyez = Nothing

                Return False
            Catch
            End Try

        End Try

        If oOyez Is Nothing Then Return False
        Dim nPages As Integer = 0
        Try
            ' If the page count call fails, nPages stays 0 and the form is treated as empty.
            nPages = oOyez.GetPages()
        Catch
        End Try

        If nPages = 0 Then
            Try
                oOyez.exit()
            Catch
            End Try
            Try
                Marshal.FinalReleaseComObject(oOyez)
            Catch
            End Try
            oOyez = Nothing

            Return False
        End If

        ' Pages are numbered from 1. An error anywhere on one page skips the rest of that page,
        ' but the loop still moves on to the next page.
        For nPageNumber As Integer = 1 To nPages
            Try
                oOyez.selectpage(nPageNumber)
                Dim nFields As Integer = oOyez.GetFields
                Dim sFieldLIst As String = oOyez.GetFieldList
                ' The list holds indices as text, for example "3,7,12". Loop field 1 reads
                ' sFields(0), which is "3", and that index, not the loop counter, is what GetLabel
                ' and fillfield receive. If GetFields reports more fields than the list holds, the
                ' extra iterations throw and are skipped.
                Dim sFields() As String = sFieldLIst.Split(",")

                Try
                    For nField As Integer = 1 To nFields
                        Dim sFieldName As String = ""
                        Dim nFieldIndex As Integer
                        Try
                            nFieldIndex = CInt(sFields(nField - 1))
                            sFieldName = oOyez.GetLabel(nFieldIndex)
                            Dim sValue As String = ""
                            Try
                                ' Handlers run synchronously here. An exception in a handler is
                                ' swallowed, and the field is treated as unanswered.
                                RaiseEvent GetField(sFieldName, nPageNumber, sValue)
                            Catch
                            End Try

                            ' Nothing or an empty string means no answer, so the field is not
                            ' written.
                            If Not String.IsNullOrEmpty(sValue) Then
                                Try
                                    oOyez.fillfield(nFieldIndex, sValue)
                                Catch
                                End Try
                            End If

                        Catch

                        End Try
                    Next
                Catch
                End Try
            Catch
            End Try
        Next

        Dim bStored As Boolean = False
        Try
            If Not oOyez Is Nothing Then
                ' bStored becomes True only if store returns without throwing.
                oOyez.store(sSaveTo)
                bStored = True
            End If
        Catch
        End Try

        Try
            If Not oOyez Is Nothing Then
                ' Exit comes before release, the same teardown order used on the other paths.
                oOyez.exit()
            End If
        Catch
        End Try

        Try
            Marshal.FinalReleaseComObject(oOyez)
        Catch
        End Try
        oOyez = Nothing


        ' Store errors are swallowed, so a completed store call and the file's existence are the evidence of success.
        Try
            If Not bStored OrElse Not File.Exists(sSaveTo) Then

                Return False
            End If
        Catch
            Return False
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Reports every field's label, value and page through ListField. Afterwards discard, exit and
    ''' release close the session without any store call.
    ''' </summary>
    Public Sub ListOyezFormFields(ByVal sTemplatePath As String)

        Dim oOyez As Object = Nothing
        Try
            oOyez = Activator.CreateInstance(moType)
        Catch
            Return
        End Try

        If oOyez Is Nothing Then Return


        Try
            oOyez.load(sTemplatePath)
        Catch
            Try
                Try
                    oOyez.exit()
                Catch
                End Try
                Try
                    Marshal.FinalReleaseComObject(oOyez)
                Catch
                End Try
                oOyez = Nothing
                Return
            Catch
            End Try

        End Try

        If oOyez Is Nothing Then Return
        Dim nPages As Integer = 0
        Try
            nPages = oOyez.GetPages()
        Catch
        End Try

        If nPages = 0 Then
            Try
                oOyez.exit()
            Catch
            End Try
            Try
                Marshal.FinalReleaseComObject(oOyez)
            Catch
            End Try
            oOyez = Nothing

        End If

        For nPageNumber As Integer = 1 To nPages
            Try
                oOyez.selectpage(nPageNumber)
                Dim nFields As Integer = oOyez.GetFields
                Dim sFieldLIst As String = oOyez.GetFieldList
                Dim sFields() As String = sFieldLIst.Split(",")

                Try
                    For nField As Integer = 1 To nFields
                        Dim sFieldName As String = ""
                        Dim sFieldValue As String = ""
                        Dim nFieldIndex As Integer
                        Try
                            nFieldIndex = CInt(sFields(nField - 1))
                            sFieldName = oOyez.GetLabel(nFieldIndex)
                            ' GetField takes no arguments, so it reads whatever fillat has just
                            ' selected. These two calls must stay in this order.
                            oOyez.fillat(nPageNumber, nFieldIndex)
                            sFieldValue = oOyez.GetField

                            Try
                                ' A handler exception is swallowed, so the listing continues with
                                ' the next field.
                                RaiseEvent ListField(sFieldName, sFieldValue, nPageNumber)
                            Catch
                            End Try

                        Catch

                        End Try
                    Next
                Catch
                End Try
            Catch
            End Try
        Next
        Try
            ' Closes the loaded form without storing it, unlike FillOyezForm.
            oOyez.discard()
        Catch
        End Try

        Try
            oOyez.exit()
        Catch
        End Try

        Try
            Marshal.FinalReleaseComObject(oOyez)
        Catch
        End Try
        oOyez = Nothing

    End Sub

    Public Sub New()
        ' GetTypeFromProgID returns Nothing, rather than throwing, when the ProgID is not
        ' registered.
        moType = Type.GetTypeFromProgID("OyezLegalForms.Application")
    End Sub

End Class
