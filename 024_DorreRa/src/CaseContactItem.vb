Imports EvlavelData

''' <summary>
''' Contact details for one case. Strings default to empty and ConNum to 0, so a new item can be
''' bound or concatenated without null checks.
''' </summary>
Public Class CaseContactItem
#Region "Properties"
    ''' <summary>
    ''' Every property is auto-implemented with a public setter, so the constructor's values are
    ''' only starting points; a caller can still assign Nothing afterwards.
    ''' </summary>
    Public Property CaseCode As String
    Public Property ConType As String
    Public Property TypeDescription As String
    ''' <summary>
    ''' ConNum is the only numeric property, so it is the only one that starts at 0 rather than as
    ''' an empty string or False.
    ''' </summary>
    Public Property ConNum As Integer
    Public Property NameCode As String
    Public Property NameOrCompany As String
    Public Property Name As String
    Public Property Salutation As String
    Public Property Title As String
    Public Property Company As String
    Public Property Address As String
    Public Property PhoneNo As String
    Public Property FaxNo As String
    Public Property HomeNo As String
    Public Property MobileNo As String
    Public Property EMail As String
    Public Property SolCode As String
    Public Property SolRef As String
    Public Property InsCode As String
    Public Property InsRef As String
    Public Property IsAssociateOtherSide As Boolean
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The only constructor takes no arguments, so callers fill an item by setting properties after
    ''' creating it, for example with an object initializer.
    ''' </summary>
    Sub New()
        Me.CaseCode = ""
        Me.ConType = ""
        Me.TypeDescription = ""
        Me.ConNum = 0
        Me.NameCode = ""
        Me.NameOrCompany = ""
        Me.Name = ""
        Me.Salutation = ""
        Me.Title = ""
        Me.Company = ""
        Me.Address = ""
        Me.PhoneNo = ""
        Me.FaxNo = ""
        Me.HomeNo = ""
        Me.MobileNo = ""
        Me.EMail = ""
        Me.SolCode = ""
        Me.SolRef = ""
        Me.InsCode = ""
        Me.InsRef = ""
        ' Boolean already defaults to False, so this line keeps every property's starting value
        ' written out in one place.
        Me.IsAssociateOtherSide = False
    End Sub
#End Region

End Class
