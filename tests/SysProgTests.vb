Imports Xunit

''' <summary>SysProg's job the collectors rest on: AsyncHelper.DisposeProgress closes the progress window.</summary>
Public Class SysProgTests
    <Fact>
    Public Sub DisposeProgressClosesTheProgressWindow()
        Dim helper As New SysProg.AsyncHelper(Nothing)
        Assert.False(helper.Stoped())
        helper.DisposeProgress()
        Assert.True(helper.Stoped())
    End Sub
End Class
