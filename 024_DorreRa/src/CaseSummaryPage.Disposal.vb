Imports System.Windows.Markup
Imports KHSearch.KHSearch
Imports System.Threading
Imports EvlavelData.KeyholeDocs
Partial Public Class CaseSummaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

#Region "Disposal"

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            ' When disposing is False, nothing is released and only the flag below is set.
            If disposing Then
                If Me.dtInitialLoad IsNot Nothing Then
                    Try
                        Me.dtInitialLoad.Stop()
                    Catch
                    End Try
                    ' Kept in its own Try so a Stop that throws still lets the timer be disposed.
                    Try
                        Me.dtInitialLoad.Dispose()
                    Catch
                    End Try
                    Me.dtInitialLoad = Nothing
                End If

                If Me.dtFocusComment IsNot Nothing Then
                    Try
                        Me.dtFocusComment.Stop()
                    Catch
                    End Try
                    Try
                        Me.dtFocusComment.Dispose()
                    Catch
                    End Try
                    Me.dtFocusComment = Nothing
                End If

                'much of the disposal below could simply be done in another disposal sub in a partial class, 
                'since we're just explicitly getting rid of the references in them

                Try
                    If Me.m_oMatterSelector IsNot Nothing Then
                        ' Removing the handlers keeps the selector's delegates from holding this
                        ' page reachable after the reference below is dropped.
                        RemoveHandler m_oMatterSelector.AboutToSelectMatter, AddressOf Me.m_oMatterSelector_AboutToSelectMatter
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf Me.m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try
                If Me.dsPageLoad IsNot Nothing Then
                    Try
                        Me.dsPageLoad.Dispose()
                    Catch

                    End Try
                    Me.dsPageLoad = Nothing
                End If
                ' Cleared only after the handlers are removed, since RemoveHandler needs this
                ' instance.
                Me.m_oMatterSelector = Nothing
                Me.m_oME = Nothing
                Me.dtInitialLoad = Nothing

            End If

        End If
        ' Set even when disposing is False, so any later call, including Dispose(True), skips all
        ' cleanup.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
