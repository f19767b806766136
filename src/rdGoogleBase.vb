''' <summary>
''' Builds the Google services' initializer from a stored OAuth token. GOOGLE_API_BASE_URI, when
''' set, points the services at another server than Google's.
''' </summary>
Public Class rdGoogleBase

    Protected ReadOnly Property ServiceInitializer As BaseClientService.Initializer

    Public Sub New(sClientID As String, sClientSecret As String, sApplicationName As String, sTokenJson As String, sUsername As String)
        Dim token = DataNoStore.ReadJsonString(Of TokenResponse)(sTokenJson).GetAwaiter().GetResult()
        Dim flow As New GoogleAuthorizationCodeFlow(New GoogleAuthorizationCodeFlow.Initializer With {
            .ClientSecrets = New ClientSecrets With {.ClientId = sClientID, .ClientSecret = sClientSecret}})
        ServiceInitializer = New BaseClientService.Initializer With {
            .HttpClientInitializer = New UserCredential(flow, sUsername, token),
            .ApplicationName = sApplicationName,
            .BaseUri = Environment.GetEnvironmentVariable("GOOGLE_API_BASE_URI")}
    End Sub

End Class
