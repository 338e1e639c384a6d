' Declares the WCF contract that callers use to reach the Core, covering version lookup, status,
' tag and run reporting, and log on or off, together with the serializable error codes.
Imports System.ServiceModel

<ServiceContract()>
Public Interface ICoreService

    <OperationContract()>
    Function GetVersion() As String
    <OperationContract()>
    Function SetStationStatus(ByVal Status As StationStatus) As CoreResponse
    <OperationContract()>
    Function LogTagObservation(ByVal TagObs As TagObservation) As CoreResponse
    <OperationContract()>
    Function SendRunVerification(ByVal RunVer As RunVerification) As CoreResponse
    <OperationContract()>
    Function StationLogOn() As CoreAuthResponse
    <OperationContract()>
    Function StationLogOff() As CoreResponse
End Interface

<Serializable(), System.Xml.Serialization.XmlType("ErrorCode")>
Public Enum ErrorCode
    ''' <summary>
    ''' Success is 0, and members without explicit values count up by one, so TxError is 10.
    ''' </summary>
    Success
    NotAuthorized
    InvalidActivationKey
    DatabaseError
    NotFound
    ServerFault
    NoResponse
    BaseNotAuthorized
    StationNotRegistered
    StationAlreadyConnected
    ''' <summary>First of the codes for a transaction the Core could not carry out (IsTxError).</summary>
    TxError
    ServiceNotFunctional
    WebServiceError
    StorageError
    InvalidSqlOperation
    ''' <summary>
    ''' Unknown is pinned at 255, so inserting codes above it leaves its value unchanged.
    ''' </summary>
    Unknown = &HFF
End Enum
