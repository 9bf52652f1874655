' Adds HTTP Basic authentication to outgoing WCF client calls. BasicAuthenticationBehavior is
' attached to a client endpoint and keeps the credentials. When the runtime applies the behavior,
' it registers a BasicAuthenticationInspector built from those credentials. The inspector then
' puts an Authorization header on each request message before it is sent. Only the client-side
' hook does any work; the other interface members are empty.
Imports System.Text
Imports System.ServiceModel.Dispatcher
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description

Public Class BasicAuthenticationBehavior
	Implements IEndpointBehavior
	Private ReadOnly _username As String
	Private ReadOnly _password As String
	Public Sub New(ByVal username As String, ByVal password As String)
		_username = username
		_password = password
	End Sub


	Public Sub AddBindingParameters(ByVal endpoint As ServiceEndpoint, ByVal bindingParameters As BindingParameterCollection) Implements IEndpointBehavior.AddBindingParameters
	End Sub

	Public Sub ApplyClientBehavior(ByVal endpoint As ServiceEndpoint, ByVal clientRuntime As ClientRuntime) Implements IEndpointBehavior.ApplyClientBehavior
		' Each call creates a new inspector, so the header value comes from the credentials given
		' to this behavior's constructor.
		clientRuntime.MessageInspectors.Add(New BasicAuthenticationInspector(_username, _password))
	End Sub

	Public Sub ApplyDispatchBehavior(ByVal endpoint As ServiceEndpoint, ByVal endpointDispatcher As EndpointDispatcher) Implements IEndpointBehavior.ApplyDispatchBehavior
	End Sub

	Public Sub Validate(ByVal endpoint As ServiceEndpoint) Implements IEndpointBehavior.Validate
	End Sub
End Class

Public Class BasicAuthenticationInspector
	Implements IClientMessageInspector


	Private ReadOnly _authorization As String

	Public Sub New(ByVal username As String, ByVal password As String)
		' The header text is built once: username and password joined by a colon, UTF-8 encoded,
		' then Base64. For example, "user" and "pw" become "Basic " followed by the Base64 of
		' "user:pw".
		_authorization = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(String.Format("{0}:{1}", username, password)))
	End Sub

	Public Function BeforeSendRequest(ByRef messaggio As Message, ByVal channel As IClientChannel) As Object Implements IClientMessageInspector.BeforeSendRequest
		' If the message already carries an HTTP request property, it is reused so its other
		' headers are kept. Otherwise a new one is created and added under its standard name.
		Dim proprietaHttp = messaggio.Properties.Values.OfType(Of HttpRequestMessageProperty)().FirstOrDefault()
		If proprietaHttp IsNot Nothing Then
			proprietaHttp.Headers.Add("Authorization", _authorization)
		Else
			proprietaHttp = New HttpRequestMessageProperty()
			proprietaHttp.Headers.Add("Authorization", _authorization)
			messaggio.Properties.Add(HttpRequestMessageProperty.Name, proprietaHttp)
		End If
		Return Nothing
	End Function

	Public Sub AfterReceiveReply(ByRef reply As Message, ByVal correlationState As Object) Implements IClientMessageInspector.AfterReceiveReply
	End Sub

End Class
