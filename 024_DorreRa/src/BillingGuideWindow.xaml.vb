' Declares part of a WPF dialog window that keeps a page object, a bill item and a list of
' controls, and exposes the change event that WPF data binding listens to.
Imports KHSkins
Imports KHButtons
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports DevExpress.Utils

Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window
    Implements IDialog, INotifyPropertyChanged

#Region " Propierties "

    Private oPage As BillingGuidePageSAM4
    Private m_oBill As BillListItemSAM4
    ''' <summary>
    ''' Typed as Object so it can hold items of any type, and it stays Nothing until a list is
    ''' assigned.
    ''' </summary>
    Private lControls As List(Of Object)

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Controls "

#End Region


End Class
