' Declares the WCF service contract that clients call to confirm serials with device and phone
' details, load serials by batch, look up, list and delete serials and their activations, and read
' activation counts. Every operation is request-reply, the contract keeps the default session
' mode, and no fault contracts are declared.
Imports System.ServiceModel

<ServiceContract()>
Public Interface IActivation
    ''' <summary>
    ''' By default each method and parameter name becomes part of the wire contract, so renaming
    ''' one, even only its casing, breaks clients built against the current names.
    ''' </summary>
    <OperationContract()> _
    Function confirmSerial(ByVal serial As String, ByVal fingerprint As String, ByVal WelvobexBuddyPhoneNo As String, ByVal computername As String, ByVal Phonenumber As String, ByVal examinationname As String, ByVal isyatadevice As Boolean, ByVal ActivationMode As String) As String
    <OperationContract()> _
    Function confirmSerialSmS(ByVal fingerprint As String, ByVal PhoneNo As String) As Boolean
    <OperationContract()> _
    Function LoadSerial(ByVal serial As String, ByVal batch As String, ByVal licenseType As String) As Boolean
    <OperationContract()> _
    Function GetSerialDetail(ByVal serialnumber As String) As SerialData
    <OperationContract()> _
    Function GetSerialUsageDetails(ByVal serialnumber As String) As SerialUsage
    <OperationContract()> _
    Function DeleteSerial(ByVal serialid As String) As Boolean
    <OperationContract()> _
    Function deleteserialactivation(ByVal graphid As String) As Boolean
    <OperationContract()> _
    Function deleteserialsecondaryactivation(ByVal graphid As String) As Boolean
    <OperationContract()> _
    Function GetListofUsedSerial() As List(Of SerialUsage)
    <OperationContract()> _
    Function GetListofLoadedSerial() As List(Of SerialData)
    <OperationContract()> _
    Function GetLoadedSerialByBatch(ByVal BatchNo As String) As List(Of SerialData)
    'Reports
    <OperationContract()> _
    Function GetNumberofUnsuccesfulActivations() As Integer
    <OperationContract()> _
    Function GetNumberofUnsucessfulToday() As Integer
    <OperationContract()> _
    Function GetNumberofLoadedSerialsLoaded() As Integer
    <OperationContract()> _
    Function GetNumberofSuccessfulActivations() As Integer
    <OperationContract()> _
    Function GetNumberofSuccesfulActivationsToday() As Integer
End Interface
