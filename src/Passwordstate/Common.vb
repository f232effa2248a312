Namespace Passwordstate

    Public Class Common

        Public Shared Function ReturnCSSStyling() As String
            Return "<link rel=""stylesheet"" type=""text/css"" href=""/styles/site.css"" />"
        End Function

        ''' <summary>
        ''' A session that has lost its values (it expired) starts again at "/", as Page_Load does.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(ByVal PagePath As String)
            If HttpContext.Current.Session("BuildNo") = "" Then
                HttpContext.Current.Response.Redirect("/", True)
            End If
        End Sub

        Public Shared Function GetIPAddress() As String
            Return HttpContext.Current.Request.UserHostAddress
        End Function

        ''' <summary>
        ''' Runs one statement on the Passwordstate database, the values filling its "?" marks in
        ''' order, and hands each row it returns to ReadRow.
        ''' </summary>
        Friend Shared Sub RunQuery(ByVal scmd As String, ByVal ReadRow As Action(Of OleDb.OleDbDataReader), ByVal ParamArray Values() As Object)
            Using myConnection As New OleDb.OleDbConnection("Provider=SQLNCLI11;" & Configuration.ConfigurationManager.ConnectionStrings("PasswordstateConnectionString").ConnectionString)
                myConnection.Open()
                Using myCommand As New OleDb.OleDbCommand(scmd, myConnection)
                    For Each Value As Object In Values
                        myCommand.Parameters.AddWithValue("?", Value)
                    Next
                    Using myReader As OleDb.OleDbDataReader = myCommand.ExecuteReader()
                        Do While myReader.Read()
                            ReadRow(myReader)
                        Loop
                    End Using
                End Using
            End Using
        End Sub

    End Class

End Namespace
