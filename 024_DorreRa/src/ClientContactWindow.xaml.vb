' Declares a WPF window class that implements IDialog and holds state for a client contact screen.
' That state is a fixed design size, the current matter code and group id, string fields for one
' other contact's personal and address details, and string fields for a company officer's
' appointment.
Imports EvlaVel.DatabaseUtility
Imports EvlaVel
Imports KHCommonControls
Imports DevExpress.Xpf.Printing
Imports KHDocTextHandler
Imports EvlaVel.DbUtility
Imports KHAzureFunctions.AzureModels
Imports KHAzureFunctions
Imports DevExpress.Xpf.Grid
Imports System.Threading
Imports DevExpress.XtraPrinting
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Xpf.Ribbon
Imports DevExpress.Xpf.RichEdit
Imports DevProject.Controls.Calculator
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class ClientContactWindow
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Width and height, 800 by 660, in device-independent units, at which the window layout was
    ''' designed.
    ''' </summary>
    Private Const nDesignWidth As Integer = 800
    Private Const nDesignHeight As Integer = 660

#Region " Variables & Properties "

    Private msCurrentMatterCode As String
    Private CurrentGroupId As Integer

    ''' <summary>
    ''' Every detail is stored as text, including birth, marriage and death dates, so assignment
    ''' does no date parsing or validation.
    ''' </summary>
    Private _OtherContactDetailsInitials As String
    Private _OtherContactDetailsFullName As String
    Private _OtherContactDetailsHomePhone As String
    Private _OtherContactDetailsFWorkPhone As String

    Private _OtherContactDetailsMobile As String

    Private _OtherContactDetailsFirstName As String
    Private _OtherContactDetailsSurname As String

    Private _OtherContactDetailsSalutation As String

    Private _OtherContactDetailsPPSNumber As String

    Private _OtherContactDetailsTitle As String
    Private _OtherContactDetailsAddress As String
    Private _OtherContactDetailsEamilAddress As String
    Private _OtherContactDetailsDOB As String
    Private _OtherContactDetailsMarriageDate As String
    Private _OtherContactDetailsOccupation As String

    Private _OtherContactDetailsDateofDeath As String

    Private _OtherContactDetailsMaritalStatus As String
    Private _OtherContactDetailsFaxNumber As String

    Private _OtherContactDetailsPostalCode As String

    Private _OtherContactDetailsCounty As String

    ''' <summary>
    ''' Starts as False, as every Boolean field does in Visual Basic.
    ''' </summary>
    Private mbLoading As Boolean
    Private _OfficersName As String
    Private _CoSecretary As String
    ''' <summary>
    ''' Appointment and resignation dates are plain strings too.
    ''' </summary>
    Private _DateAppointed As String
    Private _DateResigned As String
    Private _ContactOfficer As String
    Private _RecordId As String

#End Region

End Class
