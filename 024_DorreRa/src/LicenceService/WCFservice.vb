' Defines the client side of the IService1 service contract: a data-contract type that carries a
' DataTable of user rows, and a ClientBase proxy whose every operation passes its arguments
' unchanged to the channel and returns the service's reply as is. The operations that fetch user
' or licence data return UserInformation, which raises PropertyChanged when its table is replaced
' so that bound views can refresh. The proxy needs an endpoint, taken from configuration or from a
' binding and address, before any call. Each call blocks until the service answers, and service
' faults or communication errors reach the caller because nothing here catches them.
Imports System.ServiceModel
Namespace LicenceService

    ''' <summary>
    ''' The contract name and namespace must match what the service sends, or replies will not
    ''' deserialize into this type.
    ''' </summary>
    <System.Serializable(),
     System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("System.Runtime.Serialization", "4.0.0.0"),
     System.Runtime.Serialization.DataContract(Name:="UserInformation", [Namespace]:="http://schemas.datacontract.org/2004/07/KHLicenseGeneration")>
    Public Class UserInformation
        Implements System.Runtime.Serialization.IExtensibleDataObject, System.ComponentModel.INotifyPropertyChanged

        ''' <summary>
        ''' Holds reply members this contract does not declare, so they survive a round trip back to
        ''' the service; NonSerialized keeps it out of binary serialization.
        ''' </summary>
        <System.NonSerialized()>
        Private extensionDataField As System.Runtime.Serialization.ExtensionDataObject

        ''' <summary>
        ''' OptionalField lets binary deserialization succeed on data without this field, leaving
        ''' the table Nothing.
        ''' </summary>
        <System.Runtime.Serialization.OptionalField()>
        Private UserInfoTableField As System.Data.DataTable

        ''' <summary>
        ''' Required by IExtensibleDataObject; the data-contract serializer reads and writes it
        ''' itself.
        ''' </summary>
        Public Property ExtensionData() As System.Runtime.Serialization.ExtensionDataObject Implements System.Runtime.Serialization.IExtensibleDataObject.ExtensionData
            Get
                Return Me.extensionDataField
            End Get
            Set(ByVal Value As System.Runtime.Serialization.ExtensionDataObject)
                Me.extensionDataField = Value
            End Set
        End Property

        ''' <summary>
        ''' DataMember sits on the property, so deserialization assigns through this setter and its
        ''' change check.
        ''' </summary>
        <System.Runtime.Serialization.DataMember()>
        Public Property UserInfoTable() As System.Data.DataTable
            Get
                Return Me.UserInfoTableField
            End Get
            Set(ByVal value As System.Data.DataTable)
                ' Only a different table object raises PropertyChanged; editing rows inside the
                ' same table, or assigning it again, reports nothing here.
                If Not Object.ReferenceEquals(Me.UserInfoTableField, value) Then
                    Me.UserInfoTableField = value
                    Me.RaisePropertyChanged("UserInfoTable")
                End If
            End Set
        End Property

        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    ''' <summary>
    ''' ClientBase builds the channel on first use; once it has faulted it cannot be reused, so
    ''' callers create a new client after a communication error.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough(),
     System.CodeDom.Compiler.GeneratedCode("System.ServiceModel", "4.0.0.0")>
    Public Class Service1Client
        Inherits ClientBase(Of IService1)
        Implements IService1

        ''' <summary>
        ''' Reads the IService1 endpoint from the application configuration file.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String)
            MyBase.New(endpointConfigurationName)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(endpointConfigurationName, remoteAddress)
        End Sub

        ''' <summary>
        ''' Needs no configuration file, because the binding and address are supplied in code.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        ''' <summary>
        ''' The service does the encryption; this call only sends the text and returns the service's
        ''' string.
        ''' </summary>
        Public Function EncryptPlainText(ByVal plainText As String) As String Implements IService1.EncryptPlainText
            Return MyBase.Channel.EncryptPlainText(plainText)
        End Function

        Public Function DecryptText(ByVal cyperText As String) As String Implements IService1.DecryptText
            Return MyBase.Channel.DecryptText(cyperText)
        End Function

        ''' <summary>
        ''' UserInfoTable holds whatever rows the service returns and may be Nothing if the service
        ''' sends none.
        ''' </summary>
        Public Function GetLicenseInformation(ByVal UserId As Integer) As LicenceService.UserInformation Implements IService1.GetLicenseInformation
            Return MyBase.Channel.GetLicenseInformation(UserId)
        End Function

        ''' <summary>
        ''' Returns a bare DataTable instead of wrapping it in UserInformation like the other reads.
        ''' </summary>
        Public Function GetAdminDetails() As DataTable Implements IService1.GetAdminDetails
            Return MyBase.Channel.GetAdminDetails()
        End Function

        Public Function GetUserInformation() As LicenceService.UserInformation Implements IService1.GetUserInformation
            Return MyBase.Channel.GetUserInformation()
        End Function

        Public Function GetAdminUserInformation() As LicenceService.UserInformation Implements IService1.GetAdminUserInformation
            Return MyBase.Channel.GetAdminUserInformation()
        End Function

        ''' <summary>
        ''' This Integer, like those from the save, update, renew and login calls, comes straight
        ''' from the service; the proxy gives it no meaning of its own.
        ''' </summary>
        Public Function DeleteLicenseInformation(ByVal UserId As Integer) As Integer Implements IService1.DeleteLicenseInformation
            Return MyBase.Channel.DeleteLicenseInformation(UserId)
        End Function

        Public Function DeleteUserInformation(ByVal UserId As Integer) As Integer Implements IService1.DeleteUserInformation
            Return MyBase.Channel.DeleteUserInformation(UserId)
        End Function

        Public Function GetLicenseInfoForEdit(ByVal UserId As Integer) As LicenceService.UserInformation Implements IService1.GetLicenseInfoForEdit
            Return MyBase.Channel.GetLicenseInfoForEdit(UserId)
        End Function

        Public Function SavePersonalDetails(ByVal ContactName As String, ByVal emailId As String, ByVal Number As String, ByVal Address As String, ByVal LicenseTo As String) As Integer Implements IService1.SavePersonalDetails
            Return MyBase.Channel.SavePersonalDetails(ContactName, emailId, Number, Address, LicenseTo)
        End Function

        Public Function UpdateLicenseInformation(ByVal UserId As Integer, ByVal Name As String, ByVal EmailId As String, ByVal Number As String, ByVal Address As String, ByVal LicenseKey As String, ByVal LicenseTo As String) As Integer Implements IService1.UpdateLicenseInformation
            Return MyBase.Channel.UpdateLicenseInformation(UserId, Name, EmailId, Number, Address, LicenseKey, LicenseTo)
        End Function

        Public Function RenewLicense(ByVal UserId As Integer, ByVal LicenseInfomation As String, ByVal SerialKey As String) As Integer Implements IService1.RenewLicense
            Return MyBase.Channel.RenewLicense(UserId, LicenseInfomation, SerialKey)
        End Function

        Public Function SaveLicenseKey(ByVal UserId As Integer, ByVal EncryptedData As String, ByVal SerialKey As String) As Integer Implements IService1.SaveLicenseKey
            Return MyBase.Channel.SaveLicenseKey(UserId, EncryptedData, SerialKey)
        End Function

        Public Function SaveAdminUserPersonalDetail(ByVal UserId As Integer, ByVal UserName As String, ByVal Emailid As String, ByVal Number As String, ByVal Address As String, ByVal Password As String) As Integer Implements IService1.SaveAdminUserPersonalDetail
            Return MyBase.Channel.SaveAdminUserPersonalDetail(UserId, UserName, Emailid, Number, Address, Password)
        End Function

        Public Function GetInformationForEdit(ByVal UserId As Integer) As LicenceService.UserInformation Implements IService1.GetInformationForEdit
            Return MyBase.Channel.GetInformationForEdit(UserId)
        End Function

        ''' <summary>
        ''' The login decision is made by the service; the proxy only relays both strings and its
        ''' Integer reply.
        ''' </summary>
        Public Function CheckUserLogin(ByVal Username As String, ByVal Password As String) As Integer Implements IService1.CheckUserLogin
            Return MyBase.Channel.CheckUserLogin(Username, Password)
        End Function

        ''' <summary>
        ''' Returns the service's string for the serial unchanged.
        ''' </summary>
        Public Function GetLicenseKeyBySerial(ByVal SerialKey As String) As String Implements IService1.GetLicenseKeyBySerial
            Return MyBase.Channel.GetLicenseKeyBySerial(SerialKey)
        End Function

    End Class
End Namespace
