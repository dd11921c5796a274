' Stand-in for the Telerik.Web.UI control library, which no registry here serves: only what duo.aspx uses.
' Postbacks stay whole-page postbacks; the AJAX settings are kept as the markup writes them.
Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    Public Class RadCodeBlock
        Inherits Control
    End Class

    <ParseChildren(True)>
    Public Class RadAjaxManager
        Inherits Control

        Public Property AsyncPostBackTimeout As Integer

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        Public Sub Alert(ByVal Message As String)
            ScriptManager.RegisterStartupScript(Page, GetType(RadAjaxManager), "Alert", "alert(" & HttpUtility.JavaScriptStringEncode(Message, True) & ");", True)
        End Sub

    End Class

    <ParseChildren(True)>
    Public Class AjaxSetting
        Public Property AjaxControlID As String

        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
        Public Property UpdatePanelRenderMode As UpdatePanelRenderMode
    End Class

End Namespace
