Namespace ToolsFun

    ''' <summary>
    ''' Messages to the user of a page.
    ''' </summary>
    Public Module WebMsgFun

        ''' <summary>
        ''' Returns nothing; writes a browser alert with parMsg into the response. The script is
        ''' written straight into the response, so it also reaches the browser when the caller ends
        ''' the response at once.
        ''' </summary>
        Public Sub Show(ByVal parMsg As String)
            HttpContext.Current.Response.Write("<script type=""text/javascript"">alert('" & _
                HttpUtility.JavaScriptStringEncode(parMsg & "") & "');</script>")
        End Sub

    End Module

End Namespace
