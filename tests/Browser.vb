Imports MySqlConnector
Imports OtpNet

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Talks to the running site as a browser does: Basic credentials for the Windows logon, cookies,
''' the page's hidden fields and postbacks. A postback's redirect is not followed: Url is its target.
''' </summary>
Public Class Browser
    Private ReadOnly Client As HttpClient
    Public Url As String = "/"
    Public Html As String = ""

    Public Sub New(ByVal LogonUser As String, ByVal LogonPassword As String)
        Client = New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri("http://127.0.0.1:8080")}
        Client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(LogonUser & ":" & LogonPassword)))
    End Sub

    Public Function Open(ByVal Address As String) As Browser
        Return Receive(Client.GetAsync(Address).Result, True)
    End Function

    Public Function PostBack(ByVal Target As String, ByVal ParamArray Fields() As String) As Browser
        Dim Form As New Dictionary(Of String, String)
        For Each Hidden As Match In Regex.Matches(Html, "<input type=""hidden"" name=""([^""]*)"" id=""[^""]*"" value=""([^""]*)""")
            Form(Hidden.Groups(1).Value) = Net.WebUtility.HtmlDecode(Hidden.Groups(2).Value)
        Next
        Form("__EVENTTARGET") = Target
        For i As Integer = 0 To Fields.Length - 1 Step 2
            Form(Fields(i)) = Fields(i + 1)
        Next
        Return Receive(Client.PostAsync(Url, New FormUrlEncodedContent(Form)).Result, False)
    End Function

    ''' <summary>
    ''' Signs in as the page's own script does: LogonButton, then LogonButton2 when the page asks
    ''' for it. Domain is the key of the domain list entry ("" for a local account), or Nothing
    ''' where the list is hidden.
    ''' </summary>
    Public Function SignIn(ByVal Domain As String, ByVal Name As String, ByVal Password As String, ByVal Code As String) As Browser
        Dim Fields() As String = {"Password", Password, "GoogleVerificationCode", Code, "UserID2", Name}
        If Domain IsNot Nothing Then Fields = {"Password", Password, "GoogleVerificationCode", Code, "UserID$Context", Domain, "UserID", Name}
        PostBack("LogonButton", Fields)
        Return If(Html.Contains("clickLogonButton2();"), PostBack("LogonButton2", Fields), Me)
    End Function

    Public ReadOnly Property Status As String
        Get
            Return Net.WebUtility.HtmlDecode(Regex.Match(Html, "id=""StatusLabel""[^>]*>([^<]*)<").Groups(1).Value)
        End Get
    End Property

    Private Function Receive(ByVal Response As HttpResponseMessage, ByVal FollowRedirect As Boolean) As Browser
        Url = Response.RequestMessage.RequestUri.PathAndQuery
        If Response.StatusCode <> Net.HttpStatusCode.Found Then
            Html = Response.Content.ReadAsStringAsync().Result
            Return Me
        End If
        Url = New Uri(Response.RequestMessage.RequestUri, Response.Headers.Location).PathAndQuery
        Html = ""
        Return If(FollowRedirect, Open(Url), Me)
    End Function

    ''' <summary>The current Google Authenticator code for a sample key, or the one StepsAhead 30-second steps later.</summary>
    Public Shared Function Code(ByVal SecretKey As String, Optional ByVal StepsAhead As Integer = 0) As String
        Return New Totp(Base32Encoding.ToBytes(SecretKey)).ComputeTotp(DateTime.UtcNow.AddSeconds(30 * StepsAhead))
    End Function

    ''' <summary>Runs a statement on the site's database, values as @p0, @p1...; returns the first value.</summary>
    Public Shared Function Query(ByVal Sql As String, ByVal ParamArray Values() As Object) As Object
        Using Connection As New MySqlConnection("Server=127.0.0.1;Port=3307;Database=passwordstate;User ID=passwordstate;Password=passwordstate")
            Connection.Open()
            Using Command As New MySqlCommand(Sql, Connection)
                For i As Integer = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("@p" & i, Values(i))
                Next
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Runs a test with one system setting changed, then puts it back.</summary>
    Public Shared Sub WithSetting(ByVal Column As String, ByVal Value As Object, ByVal Test As Action)
        Dim Saved As Object = Query("SELECT " & Column & " FROM SystemSettings")
        Query("UPDATE SystemSettings SET " & Column & " = @p0", Value)
        Try
            Test()
        Finally
            Query("UPDATE SystemSettings SET " & Column & " = @p0", Saved)
        End Try
    End Sub
End Class
