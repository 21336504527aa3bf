Imports Browser = Mono.WebKit.WebBrowser

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each job through the program's own form, as the start command joins it to the stand-ins of stubs/.
Public Class Jobs
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each fact, so every test gets a fresh form and
    ''' a fresh run of the constructor.
    ''' </summary>
    Private ReadOnly form As New webAppContainer()
    ''' <summary>
    ''' GetTempFileName creates the file empty, so Opener can treat any content as the opener having
    ''' reported.
    ''' </summary>
    Private ReadOnly opened As String = Path.GetTempFileName()
    Private ReadOnly printed As New StringWriter()
    Private ReadOnly standardOutput As TextWriter = System.Console.Out

    Public Sub New()
        Environment.SetEnvironmentVariable("OPENER_LOG", opened)
        System.Console.SetOut(printed)
        ' Clears output from earlier tests so the existence checks only see this test's files;
        ' GetFiles throws if either folder is missing.
        For Each made As String In Directory.GetFiles(Folder("doc")).Concat(Directory.GetFiles(Folder("pdf2Jpeg")))
            File.Delete(made)
        Next
        form.Show()
        ' Pumps pending window messages once, so work queued while the form shows is handled
        ' before the test body runs.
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
        ' Polls every 100 ms for at most 50 tries, about 5 seconds, then reads the file anyway,
        ' which may give an empty string.
        For i As Integer = 1 To 50
            If New FileInfo(opened).Length > 0 Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(opened).Trim()
    End Function

    ' Once a form of this type shows, acts on it from another thread, as a user would.
    Private Sub WhenShown(typeName As String, act As Action(Of Form))
        Threading.Tasks.Task.Run(Sub()
                                     While Not form.IsDisposed
                                         Threading.Thread.Sleep(100)
                                         ' Forms are matched by type name and visibility from a
                                         ' thread-pool thread. The loop acts once and stops, or
                                         ' keeps polling until the main form is disposed.
                                         Dim shown As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = typeName AndAlso f.Visible)
                                         If shown IsNot Nothing Then
                                             act(shown)
                                             Exit While
                                         End If
                                     End While
                                 End Sub)
    End Sub

    Private Sub Answer(result As DialogResult)
        ' Setting DialogResult on a modal form closes it with that result; BeginInvoke makes the
        ' change on the box's UI thread.
        WhenShown("MessageBoxForm", Sub(box) box.BeginInvoke(Sub() box.DialogResult = result))
    End Sub

    ' Sends a PDF of so many pages (each its own square) as raster, and clicks this link in the gallery.
    Private Sub Raster(name As String, pages As Integer, link As String)
        Dim pdf As String = Path.GetTempFileName()
        ' Page n draws a square of n hundred points, so page 3 gives "0 0 300 300 rectfill
        ' showpage". Ghostscript must be on the path.
        Dim squares As IEnumerable(Of String) = Enumerable.Range(1, pages).Select(Function(n) $"0 0 {n}00 {n}00 rectfill showpage")
        Process.Start("gs", $"-q -sDEVICE=pdfwrite -o {pdf} -c ""{String.Join(" ", squares)}""").WaitForExit()
        Load("", Convert.ToBase64String(File.ReadAllBytes(pdf)), name)
        ' The gallery watcher is registered before the click, because handling that click can
        ' block while the gallery is shown.
        WhenShown("pdfPageSelector", Sub(gallery) Browser.Click(link))
        Browser.Click("pdf2Jpeg.html")
    End Sub

    Private ReadOnly Property Page As WebBrowser
        Get
            ' The control is looked up by its name, so renaming it on the form breaks every test
            ' that reads Page.
            Return CType(form.Controls("WebBrowser1"), WebBrowser)
        End Get
    End Property

    <Fact>
    Public Sub OpensTheWebAppWithItsParameters()
        ' The nocache parameter may be any run of digits.
        Assert.Matches("^http://127\.0\.0\.1:8765/index\.html\?desktop=true&pdf=true&lang=fr&nocache=\d+$", Page.Url.ToString())
    End Sub

    <Fact>
    Public Sub ShowsTheVersionInTheTitle()
        Assert.Equal("melreLia [1.0.0]", form.Text)
    End Sub

    <Fact>
    Public Sub WaitNoticeCancelsTheRequestPage()
        Browser.Click("pdf2JpegWait.html")
        ' The title and cursor must change while the page stays on index.html, meaning the
        ' navigation to the wait page was cancelled.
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
        ' The 5 bytes are the length of "model", the copied model file, not of the CSV data.
        Assert.Equal($"opened: {Folder("doc/out.xls")} (5 bytes)", Opener())
    End Sub

    <Fact>
    Public Sub RequestsWithBadNamesWriteNothing()
        ' Five bad requests: a PDF name climbing with "..\", a wrong extension, an Excel name
        ' climbing with "..\", an Excel request without its "|model" part, and a raster name
        ' climbing with "..\". None may write a file or open anything.
        Load("..\x.pdf", "eA==")
        Browser.Click("launchPdf.html")
        Load("x.txt", "eA==")
        Browser.Click("launchPdf.html")
        Load("..\x.xls|model.xls", "eA==")
        Browser.Click("launchExcel.html")
        Load("out.xls", "eA==")
        Browser.Click("launchExcel.html")
        Load("", "eA==", "..\x.pdf")
        Browser.Click("pdf2Jpeg.html")
        Assert.False(File.Exists(Folder("x.pdf")))
        Assert.False(File.Exists(Folder("doc/x.txt")))
        Assert.False(File.Exists(Folder("x.xls")))
        Assert.False(File.Exists(Folder("doc/localdata.csv")))
        Assert.Equal("", File.ReadAllText(opened))
    End Sub

    <Fact>
    Public Sub ClosingSavesThenAsksForConfirmation()
        ' The answer is registered before Close, since Close waits in the modal confirmation box;
        ' answering No must leave the form alive after the autoSave script has run.
        Answer(DialogResult.No)
        form.Close()
        Assert.Contains("script: eval ('autoSave()');", printed.ToString())
        Assert.False(form.IsDisposed)
        Answer(DialogResult.Yes)
        form.Close()
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub Pdf2JpegSendsTheChosenPage()
        Raster("three pages.pdf", 3, "pdfpage-2")
        ' Page images are named with a four-digit page number after the PDF's name.
        Dim page2 As String = Convert.ToBase64String(File.ReadAllBytes(Folder("pdf2Jpeg/three pages0002.jpg")))
        Assert.Contains($"script: eval ('rasterFromEncodedImage(""{page2}"")');", printed.ToString())
        ' The page list holds one "news" element per page, three here.
        Assert.Equal(3, Xml.Linq.XDocument.Load(Folder("nav/pdfpages.xml")).Descendants("news").Count())
        Assert.Equal("melreLia [1.0.0]", form.Text)
        Assert.True(form.Enabled)
    End Sub

    <Fact>
    Public Sub Pdf2JpegConvertsOnlyANewPdf()
        Raster("same.pdf", 3, "pdfpage-1")
        File.WriteAllText(Folder("pdf2Jpeg/same0001.jpg"), "kept")
        ' The same name and page count must reuse the existing images, so the text written into
        ' the kept file is what gets sent.
        Raster("same.pdf", 3, "pdfpage-1")
        Assert.Contains("script: eval ('rasterFromEncodedImage(""a2VwdA=="")');", printed.ToString())
        ' A different page count forces a new conversion, and the image of the page that no longer
        ' exists is gone.
        Raster("same.pdf", 2, "pdfpage-1")
        Assert.NotEqual("kept", File.ReadAllText(Folder("pdf2Jpeg/same0001.jpg")))
        Assert.False(File.Exists(Folder("pdf2Jpeg/same0003.jpg")))
    End Sub

    <Fact>
    Public Sub Pdf2JpegWithoutNumberedPagesSendsTheJpg()
        Dim settings As String = Folder("nav/settings.ini")
        Dim shipped As String = File.ReadAllText(settings)
        ' The override is written before the second form is built and restored right after, so
        ' only that form is built with it. With this copy command, whole.jpg carries no page
        ' number.
        File.WriteAllText(settings, shipped & "pdf2jpeg=cp $pdf $jpg" & vbLf)
        Using other As New webAppContainer()
            File.WriteAllText(settings, shipped)
            other.Show()
            ' Click follows the last visible browser in the list, so these clicks reach the newer
            ' form's browser; Using disposes that form afterwards.
            Raster("whole.pdf", 1, "pdfpage-1")
        End Using
        Dim whole As String = Convert.ToBase64String(File.ReadAllBytes(Folder("pdf2Jpeg/whole.jpg")))
        Assert.Contains($"script: eval ('rasterFromEncodedImage(""{whole}"")');", printed.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The console is restored before the form is disposed.
        System.Console.SetOut(standardOutput)
        form.Dispose()
    End Sub
End Class
