Imports System.ServiceModel
Imports System.ServiceModel.Channels

' The AuthAnvil service reference: the TokenValidator SOAP client
Namespace AuthAnvil

    ''' <summary>
    ''' Contract for the remote token validation SOAP service; the namespace and the Action must
    ''' match what the service declares, or the call is not routed to its Authenticate method.
    ''' </summary>
    <ServiceContract([Namespace]:="http://tempuri.org/")>
    Public Interface TokenValidatorSoap

        <OperationContract(Action:="http://tempuri.org/Authenticate")>
        Function Authenticate(username As String, passcode As String, tokenType As Integer, siteID As Integer) As Boolean

    End Interface

    Public Class TokenValidatorSoapClient
        Inherits ClientBase(Of TokenValidatorSoap)
        Implements TokenValidatorSoap

        Public Sub New(binding As Binding, remoteAddress As EndpointAddress)
            MyBase.New(binding, remoteAddress)
        End Sub

        Public Function Authenticate(username As String, passcode As String, tokenType As Integer, siteID As Integer) As Boolean Implements TokenValidatorSoap.Authenticate
            ' Forwards the call over the ClientBase channel; the caller gets the service's true or
            ' false, and communication failures arrive as exceptions.
            Return Channel.Authenticate(username, passcode, tokenType, siteID)
        End Function

    End Class

End Namespace
