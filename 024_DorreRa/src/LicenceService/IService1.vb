Imports System.ServiceModel
Namespace LicenceService

    ''' <summary>
    ''' The licensing service's contract, as its client (Service1Client) calls it. The service itself
    ''' is not part of the program: the endpoint in DorreRa.exe.config points at this machine, where
    ''' nothing answers, so every call fails and activation is refused.
    ''' </summary>
    <ServiceContract(ConfigurationName:="LicenceService.IService1")>
    Public Interface IService1
        <OperationContract()> Function EncryptPlainText(ByVal plainText As String) As String
        <OperationContract()> Function DecryptText(ByVal cyperText As String) As String
        <OperationContract()> Function GetLicenseInformation(ByVal UserId As Integer) As UserInformation
        <OperationContract()> Function GetAdminDetails() As DataTable
        <OperationContract()> Function GetUserInformation() As UserInformation
        <OperationContract()> Function GetAdminUserInformation() As UserInformation
        <OperationContract()> Function DeleteLicenseInformation(ByVal UserId As Integer) As Integer
        <OperationContract()> Function DeleteUserInformation(ByVal UserId As Integer) As Integer
        <OperationContract()> Function GetLicenseInfoForEdit(ByVal UserId As Integer) As UserInformation
        <OperationContract()> Function SavePersonalDetails(ByVal ContactName As String, ByVal emailId As String, ByVal Number As String, ByVal Address As String, ByVal LicenseTo As String) As Integer
        <OperationContract()> Function UpdateLicenseInformation(ByVal UserId As Integer, ByVal Name As String, ByVal EmailId As String, ByVal Number As String, ByVal Address As String, ByVal LicenseKey As String, ByVal LicenseTo As String) As Integer
        <OperationContract()> Function RenewLicense(ByVal UserId As Integer, ByVal LicenseInfomation As String, ByVal SerialKey As String) As Integer
        <OperationContract()> Function SaveLicenseKey(ByVal UserId As Integer, ByVal EncryptedData As String, ByVal SerialKey As String) As Integer
        <OperationContract()> Function SaveAdminUserPersonalDetail(ByVal UserId As Integer, ByVal UserName As String, ByVal Emailid As String, ByVal Number As String, ByVal Address As String, ByVal Password As String) As Integer
        <OperationContract()> Function GetInformationForEdit(ByVal UserId As Integer) As UserInformation
        <OperationContract()> Function CheckUserLogin(ByVal Username As String, ByVal Password As String) As Integer
        <OperationContract()> Function GetLicenseKeyBySerial(ByVal SerialKey As String) As String
    End Interface

End Namespace
