' Stand-in for AjaxControlToolkit (not served): its script manager is the framework's ScriptManager.
Namespace AjaxControlToolkit
    Public Class ToolkitScriptManager
        Inherits ScriptManager
    End Class
End Namespace
