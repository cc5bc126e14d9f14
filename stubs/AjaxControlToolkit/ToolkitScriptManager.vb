' Stand-in for AjaxControlToolkit's ToolkitScriptManager, which NuGet does not serve:
' the framework's own ScriptManager.
Public Class ToolkitScriptManager
    Inherits ScriptManager
End Class
