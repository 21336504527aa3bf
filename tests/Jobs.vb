Imports Browser = Mono.WebKit.WebBrowser

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each job through the program's own form, as the start command joins it to the stand-ins of stubs/.
Public Class Jobs
    Implements IDisposable

    Private ReadOnly form As New webAppContainer()

    Public Sub New()
        form.Show()
        Application.DoEvents()
    End Sub

    Private ReadOnly Property Page As WebBrowser
        Get
            Return CType(form.Controls("WebBrowser1"), WebBrowser)
        End Get
    End Property

    <Fact>
    Public Sub OpensTheWebAppWithItsParameters()
        Assert.Matches("^http://127\.0\.0\.1:8765/index\.html\?desktop=true&pdf=true&lang=fr&nocache=\d+$", Page.Url.ToString())
    End Sub

    <Fact>
    Public Sub ShowsTheVersionInTheTitle()
        Assert.Equal("melreLia [1.0.0]", form.Text)
    End Sub

    <Fact>
    Public Sub WaitNoticeCancelsTheRequestPage()
        Browser.Click("pdf2JpegWait.html")
        Assert.Equal("ATTENTION >>>>> opération en cours, merci de patienter...", form.Text)
        Assert.Equal(Cursors.WaitCursor, form.Cursor)
        Assert.Contains("/index.html?", Page.Url.ToString())
    End Sub

    <Fact>
    Public Sub SetfocusGivesTheBrowserTheFocus()
        Browser.Click("setfocus")
        Application.DoEvents()
        Assert.True(Page.Focused)
        Assert.Contains("/index.html?", Page.Url.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub
End Class
