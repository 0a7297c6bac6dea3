' Stand-in for AjaxControlToolkit (not served): the page's script manager, rendering nothing. Startup
' scripts registered through ScriptManager fall back to the page's own ClientScript.
Namespace AjaxControlToolkit
    Public Class ToolkitScriptManager
        Inherits Control
    End Class
End Namespace
