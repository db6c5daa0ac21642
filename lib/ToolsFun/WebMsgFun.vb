''' <summary>
''' Shows a message to the user of the current request as a JavaScript alert. Pages and BLL
''' classes call it, so it works from HttpContext.Current, not from a Page argument.
''' </summary>
Public NotInheritable Class WebMsgFun

    Private Const ItemsKey As String = "ToolsFun.WebMsgFun"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Queues alert(message) for the page being processed. The queued alerts go out as one startup
    ''' script of the rendered page. When the page does not render - the permission gate calls
    ''' Response.End() right after Show - they are written into the response when the page
    ''' unloads, which still happens after Response.End. Outside a page (or once the page has
    ''' passed PreRender) the script is written into the response at once. Without a request the
    ''' message goes to the trace listeners.
    ''' </summary>
    Public Shared Sub Show(ByVal message As String)
        Dim script As String = "alert(" & HttpUtility.JavaScriptStringEncode(message & "", True) & ");"
        Dim ctx As HttpContext = HttpContext.Current
        If ctx Is Nothing Then
            Diagnostics.Trace.WriteLine(message)
            Return
        End If
        Dim page As Page = TryCast(ctx.CurrentHandler, Page)
        Dim queue As PageQueue = TryCast(ctx.Items(ItemsKey), PageQueue)
        If page Is Nothing OrElse (queue IsNot Nothing AndAlso queue.Sent) Then
            ctx.Response.Write(ScriptTag(script))
            Return
        End If
        If queue Is Nothing Then
            queue = New PageQueue(page)
            ctx.Items(ItemsKey) = queue
        End If
        queue.Scripts.Append(script)
    End Sub

    Private Shared Function ScriptTag(ByVal script As String) As String
        Return "<script type=""text/javascript"">" & script & "</script>"
    End Function

    ''' <summary>The alerts queued during one page request and the page events that send them.</summary>
    Private NotInheritable Class PageQueue
        Public ReadOnly Scripts As New Text.StringBuilder
        Public Sent As Boolean
        Private ReadOnly _page As Page

        Public Sub New(ByVal page As Page)
            _page = page
            AddHandler page.PreRenderComplete, AddressOf OnPreRenderComplete
            AddHandler page.Unload, AddressOf OnUnload
        End Sub

        Private Sub OnPreRenderComplete(ByVal sender As Object, ByVal e As EventArgs)
            If Sent Then Return
            Sent = True
            _page.ClientScript.RegisterStartupScript(GetType(WebMsgFun), ItemsKey, Scripts.ToString(), True)
        End Sub

        Private Sub OnUnload(ByVal sender As Object, ByVal e As EventArgs)
            If Sent Then Return
            Sent = True
            _page.Response.Write(ScriptTag(Scripts.ToString()))
        End Sub
    End Class

End Class
