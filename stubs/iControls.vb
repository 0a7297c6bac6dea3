' Stand-in for the iControls web control library: plain ASP.NET controls under the names the pages use.
Namespace iControls
    ''' <summary>Holds the skin's style sheet link; renders nothing here.</summary>
    Public Class SkinResource
        Inherits Control
    End Class

    ''' <summary>A button that asks ConfirmMessage in the browser before it posts back.</summary>
    Public Class ConfirmationButton
        Inherits Button
        Public Property ConfirmMessage As String = "Are you sure?"
        Protected Overrides Sub OnPreRender(e As EventArgs)
            OnClientClick = "return confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmMessage) & "');"
            MyBase.OnPreRender(e)
        End Sub
    End Class

    ''' <summary>A link button that asks ConfirmMessage in the browser before it posts back.</summary>
    Public Class ConfirmationLinkButton
        Inherits LinkButton
        Public Property ConfirmMessage As String = "Are you sure?"
        Protected Overrides Sub OnPreRender(e As EventArgs)
            OnClientClick = "return confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmMessage) & "');"
            MyBase.OnPreRender(e)
        End Sub
    End Class

    Public Class SingleClickButton
        Inherits Button
    End Class

    Public Class iDropDownList
        Inherits DropDownList
    End Class
End Namespace
