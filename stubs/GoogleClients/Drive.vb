' Stands in for the NuGet package Google.Apis.Drive.v2, which is not served here: only the
' members that rdGoogleSheets calls.
Namespace Google.Apis.Drive.v2
    Public Class DriveService
        Inherits BaseClientService

        Public Sub New(initializer As Initializer)
            MyBase.New(initializer)
            Files = New FilesResource With {.Service = Me}
        End Sub

        Public ReadOnly Property Files As FilesResource
        Public Overrides ReadOnly Property Name As String = "drive"
        Public Overrides ReadOnly Property BaseUri As String
            Get
                Return GetEffectiveUri(BaseUriOverride, "https://www.googleapis.com/drive/v2/")
            End Get
        End Property
        Public Overrides ReadOnly Property BasePath As String = "drive/v2/"
        Public Overrides ReadOnly Property BatchUri As String = "https://www.googleapis.com/batch/drive/v2"
        Public Overrides ReadOnly Property BatchPath As String = "batch/drive/v2"
        Public Overrides ReadOnly Property Features As IList(Of String) = New String() {}
    End Class

    Public Class FilesResource
        Friend Service As BaseClientService

        Public Function List() As ListRequest
            Return New ListRequest With {.Service = Service}
        End Function

        Public Class ListRequest
            Friend Service As BaseClientService
            Public Property Q As String

            Public Function Execute() As Data.FileList
                ' Only q is sent, as a plain GET. An error answer throws HttpRequestException
                ' here, where the real library throws GoogleApiException.
                Return GetJson(Of Data.FileList)(Service, "files?q=" & Uri.EscapeDataString(Q & ""))
            End Function
        End Class
    End Class
End Namespace

Namespace Google.Apis.Drive.v2.Data
    Public Class FileList
        Public Property Items As IList(Of File)
    End Class

    Public Class File
        Public Property Id As String
        Public Property Title As String
        Public Property OwnerNames As IList(Of String)
        Public Property ModifiedDate As DateTime?
    End Class
End Namespace
