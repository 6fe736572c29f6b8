' Stand-in for the Telerik.Web.UI controls the page declares (no registry serves them): plain controls that render their children.
Namespace Telerik.Web.UI

    Public Class RadCodeBlock
        Inherits System.Web.UI.Control
    End Class

    Public Class RadScriptManager
        Inherits System.Web.UI.ScriptManager
    End Class

    Public Class RadAjaxManager
        Inherits System.Web.UI.Control
    End Class

End Namespace
