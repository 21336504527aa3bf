Imports Browser = Mono.WebKit.WebBrowser

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each job through the program's own form, as the start command joins it to the stand-ins of stubs/.
Public Class Jobs
    Implements IDisposable

    Private ReadOnly form As New webAppContainer()
    Private ReadOnly opened As String = Path.GetTempFileName()

    Public Sub New()
        Environment.SetEnvironmentVariable("OPENER_LOG", opened)
        form.Show()
        Application.DoEvents()
    End Sub

    Private Shared Function Folder(name As String) As String
        Return Path.Combine(Application.StartupPath, name)
    End Function

    ' Opens a page of the test's own, its elements filled as the web app would fill them.
    Private Sub Load(fileName As String, data As String, Optional raster As String = "")
        Dim page As String = Path.Combine(Path.GetTempPath(), "melreLia-page.html")
        File.WriteAllText(page, $"<span id=""file"">{fileName}</span><span id=""raster"">{raster}</span><span id=""data"">{data}</span>")
        Browser.Click("file://" & page)
    End Sub

    ' What the opener stand-in reported, once it has.
    Private Function Opener() As String
        For i As Integer = 1 To 50
            If New FileInfo(opened).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(opened).Trim()
    End Function

    ' Answers the next message box from another thread, as a user would.
    Private Shared Sub Answer(result As DialogResult)
        Threading.Tasks.Task.Run(Sub()
                                     Dim box As Form = Nothing
                                     While box Is Nothing
                                         Threading.Thread.Sleep(100)
                                         box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                                     End While
                                     box.BeginInvoke(Sub() box.DialogResult = result)
                                 End Sub)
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

    <Fact>
    Public Sub LaunchPdfWritesTheDocumentAndOpensIt()
        Dim pdf As Byte() = Text.Encoding.ASCII.GetBytes("%PDF-1.4 report")
        Load("report.pdf", Convert.ToBase64String(pdf))
        Browser.Click("launchPdf.html")
        Assert.Equal(pdf, File.ReadAllBytes(Folder("doc/report.pdf")))
        Assert.Equal("", Page.Document.GetElementById("data").InnerHtml)
        Assert.EndsWith("/melreLia-page.html", Page.Url.ToString())
        Assert.Equal($"opened: {Folder("doc/report.pdf")} ({pdf.Length} bytes)", Opener())
    End Sub

    <Fact>
    Public Sub LaunchExcelWritesTheDataAndOpensACopyOfTheModel()
        Dim csv As Byte() = Text.Encoding.ASCII.GetBytes("a;b" & vbLf & "1;2" & vbLf)
        File.WriteAllText(Folder("models/model.xls"), "model")
        Load("out.xls|model.xls", Convert.ToBase64String(csv))
        Browser.Click("launchExcel.html")
        Assert.Equal(csv, File.ReadAllBytes(Folder("doc/localdata.csv")))
        Assert.Equal("model", File.ReadAllText(Folder("doc/out.xls")))
        Assert.Equal($"opened: {Folder("doc/out.xls")} (5 bytes)", Opener())
    End Sub

    <Fact>
    Public Sub RequestsWithBadNamesWriteNothing()
        File.Delete(Folder("doc/localdata.csv"))
        Load("..\x.pdf", "eA==")
        Browser.Click("launchPdf.html")
        Load("..\x.xls|model.xls", "eA==")
        Browser.Click("launchExcel.html")
        Load("out.xls", "eA==")
        Browser.Click("launchExcel.html")
        Assert.False(File.Exists(Folder("x.pdf")))
        Assert.False(File.Exists(Folder("x.xls")))
        Assert.False(File.Exists(Folder("doc/localdata.csv")))
        Assert.Equal("", File.ReadAllText(opened))
    End Sub

    <Fact>
    Public Sub ClosingSavesThenAsksForConfirmation()
        Dim printed As New StringWriter()
        Console.SetOut(printed)
        Answer(DialogResult.No)
        form.Close()
        Assert.Contains("script: eval ('autoSave()');", printed.ToString())
        Assert.False(form.IsDisposed)
        Answer(DialogResult.Yes)
        form.Close()
        Assert.True(form.IsDisposed)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub
End Class
