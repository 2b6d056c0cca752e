' Holds per-instance state for a ribbon bar user control implementing IRibbonBar: strings, five
' popup flags, a document processor and a popup selector, with Option Strict Off permitting late
' binding.
Option Strict Off

Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports EvlavelCOM
Imports KHDocumentObjectModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

    Private msName As String

    ''' <summary>
    ''' Like all Visual Basic Boolean fields, these five flags start False.
    ''' </summary>
    Private mbHaveBeenOverPopupUndertakings As Boolean
    Private mbHaveBeenOverPopupPrintTimeLedger As Boolean
    Private mbHaveBeenOverPopupSearchSelect As Boolean

    Private mbHaveBeenOverPopupNewItem As Boolean
    Private mbHaveBeenOverPopupNewAML As Boolean

    ''' <summary>
    ''' Holds Nothing until assigned.
    ''' </summary>
    Private moDocumentProcessor As DocumentProcessor

    Private moWhichPopup As WhichPopup

    Private msWhatLabel As String


End Class
