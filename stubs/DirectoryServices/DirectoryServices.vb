' Stand-in for ADSI's binding (System.DirectoryServices on Windows): the classes the page calls,
' handing on to Mono's System.DirectoryServices, which has no NativeObject and searches a path
' without a DN from the empty DN. VB binds DirectoryServices.DirectoryEntry to this global namespace
' before it looks in System.
Imports Ldap = System.DirectoryServices

Namespace DirectoryServices

    Public Class DirectoryEntry
        Friend ReadOnly Entry As Ldap.DirectoryEntry
        Friend ReadOnly Password As String

        Public Sub New(ByVal path As String, ByVal username As String, ByVal password As String, ByVal authenticationType As Integer)
            Entry = New Ldap.DirectoryEntry(path, username, password, authenticationType)
            Me.Password = password
        End Sub

        ''' <summary>Binds with the entry's credentials; a wrong password throws.</summary>
        Public ReadOnly Property NativeObject As Object
            Get
                Entry.RefreshCache()
                Return Entry
            End Get
        End Property
    End Class

    Public Class DirectorySearcher
        Private ReadOnly Searcher As Ldap.DirectorySearcher

        Public Sub New(ByVal searchRoot As DirectoryEntry)
            Dim root As Ldap.DirectoryEntry = searchRoot.Entry
            ' As ADSI does, a path that names no DN is searched from the domain's default naming
            ' context, which the root DSE gives.
            If Not root.Path.Substring("LDAP://".Length).Contains("/") Then
                root = New Ldap.DirectoryEntry(root.Path & "/" & root.Properties("defaultNamingContext").Value, root.Username, searchRoot.Password, root.AuthenticationType)
            End If
            Searcher = New Ldap.DirectorySearcher(root)
        End Sub

        Public WriteOnly Property Filter As String
            Set(ByVal value As String)
                Searcher.Filter = value
            End Set
        End Property

        Public ReadOnly Property PropertiesToLoad As Specialized.StringCollection
            Get
                Return Searcher.PropertiesToLoad
            End Get
        End Property

        Public Function FindOne() As SearchResult
            Return If(Searcher.FindOne() Is Nothing, Nothing, New SearchResult)
        End Function
    End Class

    ''' <summary>A found entry; the page only tests whether there is one.</summary>
    Public Class SearchResult
    End Class

End Namespace
