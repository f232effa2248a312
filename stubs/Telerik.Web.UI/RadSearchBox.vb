' Stand-in for Telerik's RadSearchBox, which no registry here serves: a list of search contexts in
' front of a text box. It keeps its context items in view state and reads back the posted choice
' and text.
Imports System.Collections.Specialized

Namespace Telerik.Web.UI

    Public Class RadSearchBox
        Inherits Control
        Implements IPostBackDataHandler

        Public Property Text As String = ""
        Public ReadOnly Property SearchContext As New SearchContext

        Protected Overrides Function SaveViewState() As Object
            Dim items As New ArrayList
            For Each i As SearchContextItem In SearchContext.Items
                items.Add(New Pair(i.Text, i.Key))
            Next
            Return New Triplet(MyBase.SaveViewState(), items, SearchContext.SelectedIndex)
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim state As Triplet = savedState
            MyBase.LoadViewState(state.First)
            For Each p As Pair In state.Second
                SearchContext.Items.Add(New SearchContextItem(p.First, p.Second))
            Next
            SearchContext.SelectedIndex = state.Third
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Text = postCollection(postDataKey)
            Dim key As String = postCollection(postDataKey & "$Context")
            If key IsNot Nothing Then
                SearchContext.SelectedIndex = SearchContext.Items.FindIndex(Function(i) i.Key = key)
            End If
            Return False
        End Function

        ''' <summary>
        ''' Empty, and LoadPostData returns False, so the page never calls it. A changed text or
        ''' context therefore raises no server event here. Telerik's RadSearchBox has a Search
        ''' event, which this stub lacks.
        ''' </summary>
        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<select name=""{0}$Context"">", UniqueID)
            For n As Integer = 0 To SearchContext.Items.Count - 1
                writer.Write("<option value=""{0}""{1}>{2}</option>", HttpUtility.HtmlAttributeEncode(SearchContext.Items(n).Key), If(n = SearchContext.SelectedIndex, " selected=""selected""", ""), HttpUtility.HtmlEncode(SearchContext.Items(n).Text))
            Next
            writer.Write("</select><input type=""text"" id=""{0}"" name=""{1}"" value=""{2}"" />", ClientID, UniqueID, HttpUtility.HtmlAttributeEncode(Text))
        End Sub

    End Class

    Public Class SearchContext
        Public ReadOnly Property Items As New List(Of SearchContextItem)
        Public Property SelectedIndex As Integer

        Public ReadOnly Property SelectedItem As SearchContextItem
            Get
                Return Items(SelectedIndex)
            End Get
        End Property
    End Class

    Public Class SearchContextItem
        Public ReadOnly Property Text As String
        Public ReadOnly Property Key As String

        Public Sub New(ByVal text As String, ByVal key As String)
            Me.Text = text
            Me.Key = key
        End Sub
    End Class

End Namespace
