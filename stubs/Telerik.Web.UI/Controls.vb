' Stand-ins for Telerik's RadCodeBlock, RadScriptManager and RadAjaxManager, which no registry here
' serves. The page's partial rendering comes from ASP.NET AJAX itself (an UpdatePanel in the markup).
Namespace Telerik.Web.UI

    ''' <summary>Renders its content, code blocks included, where it stands.</summary>
    Public Class RadCodeBlock
        Inherits Control
    End Class

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadAjaxManager
        Inherits Control
    End Class

End Namespace
