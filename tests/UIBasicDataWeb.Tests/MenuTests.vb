''' <summary>The menu check that the pages opened from the menu run first.</summary>
Public Class MenuTests
    <Theory>
    <InlineData("FrmPlanCode.aspx")>
    <InlineData("FrmPlanCode.aspx?MenuID=999")>
    Public Sub PageWithoutMenuShowsOnlyTheRefusal(ByVal parPath As String)
        Dim objPage As WebForm = New WebForm().Open(parPath)
        Assert.Equal({"您沒有權限進入此單元。"}, objPage.Alerts)
        Assert.DoesNotContain("<form", objPage.Html)
    End Sub
End Class
