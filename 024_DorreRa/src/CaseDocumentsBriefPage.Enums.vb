Option Strict Off

Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Documents
Imports System.Windows.Controls

Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports DevExpress.Utils
Imports DevExpress.XtraPrinting

Partial Class CaseDocumentsBriefPage
    Inherits UserControl

    ''' <summary>
    ''' Paired with DocMoveDirections, this gives the four document moves: one step up or down, or
    ''' straight to the top or bottom of the section.
    ''' </summary>
    Private Enum DocMoveMagnitude
        ''' <summary>
        ''' Moves a selected document up or down one notch
        ''' </summary>
        SingleItem
        ''' <summary>
        ''' Moves a selected document to the top or bottom of its section
        ''' </summary>
        FirstOrLast
    End Enum
    ''' <summary>
    ''' Indicates the direction of movement
    ''' </summary>
    Private Enum DocMoveDirections
        Up
        Down
    End Enum
End Class
