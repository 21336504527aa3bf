Imports System.Text
Imports System.Runtime.InteropServices
Public Class webAppContainer
    ''' <summary>
    ''' Page-selector dialog, created afresh by each launchPdf2Jpeg run; launchRaster closes it
    ''' through this reference and exitPDF sets it to Nothing.
    ''' </summary>
    Private mPDF As pdfPageSelector
    ''' <summary>
    ''' Stays empty until StatusTextChanged finds a non-empty "version" element, so that handler
    ''' keeps retrying on every status change until then.
    ''' </summary>
    Private appVersion As String = ""
    ''' <summary>
    ''' The "fr" value never survives: New overwrites it with the settings.ini value, which is empty
    ''' when the key is absent because the lookup default passed is "".
    ''' </summary>
    Private appLanguage As String = "fr"
    Private appUrl As String = ""
    ''' <summary>
    ''' Command-line template in which PDFtoJpeg replaces $pdf and $jpg with quoted short file names
    ''' before writing it to the batch file.
    ''' </summary>
    Private appPdf2JpegCommand As String = ""
    Private appName As String = ""
    ''' <summary>
    ''' Caption restored by setWait(False); it stays empty until the page reports a version.
    ''' </summary>
    Private title As String = ""

    ''' <summary>
    ''' Used by ShortName to get the 8.3 form of a path; it returns the length written, or 0 on
    ''' failure.
    ''' </summary>
    Private Declare Auto Function GetShortPathName Lib "kernel32.dll" Alias "GetShortPathNameW" _
    (ByVal longPath As String, _
    <MarshalAs(UnmanagedType.LPTStr)> ByVal ShortPath As StringBuilder, _
    <MarshalAs(UnmanagedType.U4)> ByVal bufferSize As Integer) As Integer
    ''' <summary>
    ''' Reads one key of an INI section into the buffer and returns the number of characters copied;
    ''' the default is returned when the key is missing.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "kernel32" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As StringBuilder, _
    ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' One 500-character buffer serves all four reads; each call overwrites its contents, and
        ' longer values are cut to the capacity.
        Dim rs As New StringBuilder(500)
        GetPrivateProfileString("general", "url", "", rs, rs.Capacity, Application.StartupPath & "\nav\settings.ini")
        appUrl = rs.ToString
        GetPrivateProfileString("general", "name", "", rs, rs.Capacity, Application.StartupPath & "\nav\settings.ini")
        appName = rs.ToString
        GetPrivateProfileString("general", "language", "", rs, rs.Capacity, Application.StartupPath & "\nav\settings.ini")
        appLanguage = rs.ToString
        GetPrivateProfileString("general", "pdf2jpeg", "", rs, rs.Capacity, Application.StartupPath & "\nav\settings.ini")
        appPdf2JpegCommand = rs.ToString()
        ' An empty or missing pdf2jpeg key falls back to the built-in command, which uses the same
        ' $pdf and $jpg placeholders.
        If appPdf2JpegCommand.Length = 0 Then
            appPdf2JpegCommand = "pdf2img.exe -$ PDF2IMG20100220 -trimimage -f 1 -xres 300 -yres 300 -quality 80 $pdf $jpg"
        End If

        appVersion = ""
        ' The wait cursor remains until StatusTextChanged reads a version from the loaded page.
        Me.Cursor = Cursors.WaitCursor

        WebBrowser1.Dock = DockStyle.Fill
        WebBrowser1.Visible = False
        WebBrowser1.ScrollBarsEnabled = False
        ' The title is still empty here, so the caption starts blank.
        setWait(False)
        startUI()

    End Sub

    Private Sub startUI()
        Randomize()
        ' The flags tell the page it runs inside this host; nocache makes the URL differ between
        ' launches, e.g. Rnd 0.5001 gives Ceiling(10002) = 10002.
        Dim url As String = appUrl & "?desktop=true&pdf=true&lang=" & appLanguage & "&nocache=" & CInt(Math.Ceiling(Rnd() * 20000))
        WebBrowser1.Navigate(url)
        WebBrowser1.Visible = True
    End Sub

    ''' <summary>
    ''' The page asks the host for work by navigating to marker URLs; each match is cancelled so the
    ''' page stays loaded. IndexOf &gt; 0 works because AbsolutePath starts with "/", so a name
    ''' anywhere in the path matches.
    ''' </summary>
    Private Sub WebBrowser1_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        Dim evtUrl As String = e.Url.AbsolutePath
        If evtUrl.IndexOf("pdf2JpegWait.html") > 0 Then
            e.Cancel = True
            ' Only shows the busy caption and cursor; the conversion itself starts on a later
            ' pdf2Jpeg.html navigation.
            Call setWait(True)
            Me.Cursor = Cursors.WaitCursor
        ElseIf evtUrl.IndexOf("pdf2Jpeg.html") > 0 Then
            e.Cancel = True
            launchPdf2Jpeg()
        ElseIf evtUrl.IndexOf("launchPdf.html") > 0 Then
            e.Cancel = True
            launchPdf()
        ElseIf evtUrl.IndexOf("launchExcel.html") > 0 Then
            e.Cancel = True
            launchExcel()
        ElseIf evtUrl.IndexOf("setfocus") > 0 Then
            e.Cancel = True
            WebBrowser1.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Reads "target|model" from the page's file element and base64 CSV data from its data element,
    ''' writes the CSV to doc\localdata.csv, copies the model over the target in doc and opens it.
    ''' </summary>
    Private Sub launchExcel()
        Dim sfileXls As String = WebBrowser1.Document.GetElementById("file").InnerHtml
        Dim sb64 As String = WebBrowser1.Document.GetElementById("data").InnerHtml
        Dim sfileCsv As String = Application.StartupPath & "\doc\" & "localdata.csv"
        Dim sfileArray As String() = sfileXls.Split("|")
        Dim nbAttempt As Integer = 0
        ' Clearing the element means a later marker navigation finds no leftover payload.
        WebBrowser1.Document.GetElementById("data").InnerHtml = ""
        ' Any value without exactly one "|" does nothing.
        If sfileArray.Length = 2 Then
            sfileXls = Application.StartupPath & "\doc\" & sfileArray(0)
            ' Both names must still resolve inside their folders after GetFullPath, so names whose
            ' ".." segments climb out make the method return before writing anything.
            If Not IsInFolder(Application.StartupPath & "\doc\", sfileXls) OrElse
               Not IsInFolder(Application.StartupPath & "\models\", Application.StartupPath & "\models\" & sfileArray(1)) Then
                Exit Sub
            End If
            Dim sfilebase As String = sfileXls
            Delete(sfileCsv)
            My.Computer.FileSystem.WriteAllBytes(sfileCsv, System.Convert.FromBase64String(sb64), False)
            ' If the existing target cannot be deleted (for example, while it is open), a numbered
            ' name is tried instead: report.xlsx, then report~1.xlsx, then report~2.xlsx. Each try
            ' is built from sfilebase, so suffixes do not pile up.
            Do
                Try
                    If My.Computer.FileSystem.FileExists(sfileXls) Then My.Computer.FileSystem.DeleteFile(sfileXls)
                Catch ex As Exception
                    nbAttempt += 1
                    sfileXls = sfilebase.Insert(sfilebase.Length - System.IO.Path.GetExtension(sfilebase).Length, "~" & nbAttempt)
                    Continue Do
                End Try
                Exit Do
            Loop
            My.Computer.FileSystem.CopyFile(Application.StartupPath & "\models\" & sfileArray(1), sfileXls)
            ' On Unix, xdg-open gets the path with forward slashes; elsewhere the shell opens the
            ' file with its registered program.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", Chr(34) & sfileXls.Replace("\", "/") & Chr(34)) Else Process.Start(sfileXls)
        End If
    End Sub
    ''' <summary>
    ''' Same flow as launchExcel, but the decoded data is the PDF itself and the name must end in
    ''' .pdf.
    ''' </summary>
    Private Sub launchPdf()
        Dim sfilepdf As String = WebBrowser1.Document.GetElementById("file").InnerHtml
        Dim sb64 As String = WebBrowser1.Document.GetElementById("data").InnerHtml
        Dim nbAttempt As Integer = 0
        WebBrowser1.Document.GetElementById("data").InnerHtml = ""
        sfilepdf = Application.StartupPath & "\doc\" & sfilepdf
        ' A name that leaves the doc folder, or that is not a .pdf file, makes the method return
        ' before anything is written.
        If Not IsInFolder(Application.StartupPath & "\doc\", sfilepdf) OrElse Not sfilepdf.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then Exit Sub
        Dim sfilebase As String = sfilepdf
        Do
            Try
                If My.Computer.FileSystem.FileExists(sfilepdf) Then My.Computer.FileSystem.DeleteFile(sfilepdf)
            Catch ex As Exception
                nbAttempt += 1
                sfilepdf = sfilebase.Insert(sfilebase.Length - System.IO.Path.GetExtension(sfilebase).Length, "~" & nbAttempt)
                Continue Do
            End Try
            Exit Do
        Loop
        My.Computer.FileSystem.WriteAllBytes(sfilepdf, System.Convert.FromBase64String(sb64), False)
        If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", Chr(34) & sfilepdf.Replace("\", "/") & Chr(34)) Else Process.Start(sfilepdf)
    End Sub
    ''' <summary>
    ''' Saves the uploaded PDF under pdf2Jpeg, converts it to JPEG pages unless usable pages already
    ''' exist, and then shows the page selector modally.
    ''' </summary>
    Private Sub launchPdf2Jpeg()
        ' Any runtime error jumps to EndWithError, which restores the cursor and caption and
        ' discards the error.
        On Error GoTo EndWithError
        Dim imgSource As String = WebBrowser1.Document.GetElementById("raster").InnerHtml
        Dim imgBase As String = imgSource
        Dim sb64 As String = WebBrowser1.Document.GetElementById("data").InnerHtml
        Dim imgTestCache As String
        Dim existJpg As Boolean
        WebBrowser1.Document.GetElementById("data").InnerHtml = ""
        ' VB's And evaluates both sides; both the name and the data must be non-empty.
        If Len(imgSource) > 0 And Len(sb64) > 0 Then ' on peut y aller...
            Call setWait(True)
            imgSource = Application.StartupPath & "\pdf2Jpeg\" & imgSource
            If Not IsInFolder(Application.StartupPath & "\pdf2Jpeg\", imgSource) OrElse
               Not IsInFolder(Application.StartupPath & "\pdf2Jpeg\", Application.StartupPath & "\pdf2Jpeg\" & "_" & imgBase) Then
                GoTo EndWithError
            End If
            ' Dir$ returns "" when no file matches.
            existJpg = Not (Dir$(imgSource, FileAttribute.Normal) = "")
            If existJpg Then
                ' The previous upload is moved aside as "_name" so its size can be compared with
                ' the new one.
                imgBase = Application.StartupPath & "\pdf2Jpeg\" & "_" & imgBase
                Delete(imgBase)
                Rename(imgSource, imgBase)
            End If
            My.Computer.FileSystem.WriteAllBytes(imgSource, System.Convert.FromBase64String(sb64), False)
            If existJpg Then
                ' Equal byte length is the only sameness test. For example, if both files are
                ' 48213 bytes, plan.pdf reuses any existing plan*.jpg pages and skips the
                ' conversion.
                If FileLen(imgSource) = FileLen(imgBase) Then
                    imgTestCache = Replace(imgSource, ".pdf", "*.jpg", 1, , CompareMethod.Text)
                    existJpg = Not (Dir$(imgTestCache, FileAttribute.Normal) = "")
                Else
                    existJpg = False
                End If
            End If
            If Not existJpg Then imgTestCache = PDFtoJpeg(imgSource)

            mPDF = New pdfPageSelector()
            AddHandler mPDF.launchRaster, AddressOf launchRaster
            AddHandler mPDF.exitForm, AddressOf exitPDF
            ' loadPDFpages receives the bare file name from Dir$, not the full path; the dialog
            ' opens only when it returns True.
            If mPDF.loadPDFpages(Dir$(imgSource, FileAttribute.Normal)) Then
                Call setWait(False)
                Me.Cursor = Cursors.Default
                mPDF.ShowDialog()
            End If
        End If
        Me.Cursor = Cursors.Default
        Call setWait(False)
        Exit Sub
EndWithError:
        Me.Cursor = Cursors.Default
        Call setWait(False)
        Err.Clear()
    End Sub

    ''' <summary>
    ''' Runs on the dialog's launchRaster event: it closes the dialog and passes the chosen JPEG as
    ''' base64 to the page's rasterFromEncodedImage script. If the file is missing, nothing is sent.
    ''' </summary>
    Private Sub launchRaster(jpeg As String)
        mPDF.Hide()
        mPDF.Close()
        WebBrowser1.Focus()
        If Not (Dir$(jpeg, FileAttribute.Normal) = "") Then
            Dim sb64 As String = System.Convert.ToBase64String(My.Computer.FileSystem.ReadAllBytes(jpeg))
            WebBrowser1.Document.InvokeScript("rasterFromEncodedImage", New Object() {sb64})
        End If
    End Sub
    ''' <summary>
    ''' Runs on the dialog's exitForm event to drop the reference.
    ''' </summary>
    Private Sub exitPDF()
        mPDF = Nothing
    End Sub
    ''' <summary>
    ''' Normalises both paths and gives the root exactly one trailing separator, so C:\app\doc\ does
    ''' not match C:\app\docs\x.pdf.
    ''' </summary>
    Private Function IsInFolder(ByVal folder As String, ByVal path As String) As Boolean
        Dim root As String = System.IO.Path.GetFullPath(folder).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Return System.IO.Path.GetFullPath(path).StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Dir$ and Kill both accept wildcards, which PDFtoJpeg uses to remove every name*.jpg at once.
    ''' </summary>
    Private Sub Delete(ByVal sFileName As String)
        If sFileName <> "" And Dir$(sFileName, FileAttribute.Normal) <> "" Then  ' the file exists
            Kill(sFileName)   ' delete the file
        End If
    End Sub
    ''' <summary>
    ''' Falls back to the original name when the API returns 0.
    ''' </summary>
    Private Function ShortName(ByVal sFileName As String) As String
        Dim lBufferLen As Integer
        Dim sBuffer As New System.Text.StringBuilder(255) 'create the string buffer
        lBufferLen = GetShortPathName(sFileName, sBuffer, sBuffer.Capacity)
        If lBufferLen <> 0 Then ' It's OK
            ShortName = sBuffer.ToString
        Else
            ShortName = sFileName
        End If

    End Function

    ' Nom entre guillemets pour l'interpréteur du .BAT : sh sous Unix, cmd ailleurs.
    Private Function Quoted(ByVal sName As String) As String
        ' For sh, the name goes in single quotes and each embedded quote becomes '\''. For cmd, it
        ' goes in double quotes and % is doubled so it is not expanded as a variable.
        If Environment.OSVersion.Platform = PlatformID.Unix Then Return "'" & sName.Replace("'", "'\''") & "'"
        Return Chr(34) & sName.Replace("%", "%%") & Chr(34)
    End Function

    ''' <summary>
    ''' Runs the batch file hidden, without the shell, and blocks until it exits; on Unix it runs
    ''' through sh with backslashes turned into slashes. A start failure shows a message and
    ''' returns.
    ''' </summary>
    Private Sub ExecBatch(ByVal cmdline As String)
        Try
            Dim oProc As System.Diagnostics.Process

            'initiate the startinfo object
            Dim oInfo As New System.Diagnostics.ProcessStartInfo(cmdline)
            If Environment.OSVersion.Platform = PlatformID.Unix Then oInfo = New ProcessStartInfo("sh", Chr(34) & cmdline.Replace("\", "/") & Chr(34))
            oInfo.RedirectStandardError = True
            oInfo.RedirectStandardOutput = True

            oInfo.CreateNoWindow = True
            oInfo.WindowStyle = ProcessWindowStyle.Hidden

            'needed to NOT use shell - if the user has replaced cmd.exe then this could fail.
            oInfo.UseShellExecute = False

            'start the procees
            oProc = Process.Start(oInfo)
            ' Asynchronous reads drain both redirected pipes, so a chatty converter cannot fill a
            ' pipe and leave WaitForExit waiting forever.
            oProc.BeginOutputReadLine()
            oProc.BeginErrorReadLine()
            oProc.WaitForExit()
            oProc.Close()
        Catch ex As Exception
            MsgBox("Erreur. Impossible de lancer la conversion PDF.", MsgBoxStyle.Critical)
        End Try

    End Sub

    '-----------------------------------------------------
    ' PDFtoJpeg (ou scanner)
    '   Convertir un PDF en image JPEG
    '
    ' param  :  image source en PDF
    ' retour :  image JPEG Générée ou vide
    '-----------------------------------------------------
    Private Function PDFtoJpeg(sPDForg As String, Optional res As Integer = 0) As String
        ' Writes the one-line conversion command to pdf_to_jpeg.bat, runs it on the short names,
        ' then renames the produced pages to names based on the long PDF name. It returns the
        ' first renamed page, or "" when no page appeared.
        Me.Cursor = Cursors.WaitCursor
        Dim sNomPDFcourt As String ' Nom court du PDF
        Dim sNomJPEG As String     ' Nom complet du jpeg
        Dim voirAussi As String
        Dim sFileJpeg As String
        Dim iOrdre As Integer
        Dim sNomJPEGcomp As String ' Jpeg complémentaire
        Dim sNomJPEGtst As String  'Test si jpeg généré par la version complète de Ghostscript
        Dim sNomJPEGtmp  As String ' Nom jpeg çà retirer
        Dim sNomJPEGtmp2  As String ' Nom jpeg qui remplace

        Dim hfile As Long
        Dim sBat As String
        Dim sBatFile As String
        Dim i As Long

        ' Transformer le nom PDF en nom court
        sNomPDFcourt = ShortName(sPDForg)

        ' Prévoir un jpeg qui porte le nom du PDF
        ' mais avec extension .JPG
        '---------------------------
        sNomJPEG = Replace(sNomPDFcourt, ".pdf", ".jpg", , , vbTextCompare)
        sFileJpeg = Replace(sPDForg, ".pdf", ".jpg", , , vbTextCompare)
        ' Old pages are removed first so leftovers from an earlier conversion are not counted as
        ' output.
        Delete(Replace(sFileJpeg, ".jpg", "*.jpg", , , vbTextCompare))
        sNomJPEGtst = sNomJPEG

        ' Créer le .BAT de conversion et l'exécuter
        '-------------------------------------------------
        sBatFile = Application.StartupPath & "\pdf_to_jpeg.bat"
        ' Get a free file number.
        hfile = FreeFile()

        ' Output mode truncates any previous batch file.
        FileOpen(hfile, sBatFile, OpenMode.Output)
        sBat = appPdf2JpegCommand
        sBat = sBat.Replace("$pdf", Quoted(sNomPDFcourt))
        sBat = sBat.Replace("$jpg", Quoted(sNomJPEG))
        Print(hfile, sBat)

        ' Fermer le fichier.
        FileClose(hfile)
        ' Exécuter le .BAT
        ' - - - - - - - - - - -
        ExecBatch(sBatFile)

        ' Est-ce qu'il existe des pages ?
        '----------------------------------------
        sNomJPEG = Replace(sNomJPEG, ".jpg", "*.jpg", , , vbTextCompare)
        sFileJpeg = Replace(sFileJpeg, ".jpg", "*.jpg", , , vbTextCompare)

        ' Évaluer l'ordre des jpegs
        '---------------------------------
        voirAussi = Dir$(sNomJPEG, FileAttribute.Normal)
        If voirAussi <> "" Then
            ' Note: Avec la version complète, les fichiers ont tendance à ne pas porter le n °1
            If InStr(1, sNomJPEGtst, voirAussi, vbTextCompare) = 0 Then iOrdre = 1 Else iOrdre = 0


            ' Processus de rotation
            '-----------------------------
            sNomJPEGtmp2 = ""
            ' Index 0 maps to no suffix, others to four digits, e.g. 3 to "0003". Misses at 0 or 1
            ' are tolerated; after that the first failed rename ends the loop. For example, with
            ' pages 0001 to 0003, the loop stops at 4 and returns the path of page 0001.
            For i = iOrdre To 1000
                If i = 0 Then
                    voirAussi = ""
                Else
                    voirAussi = Format(i, "0000")
                End If
                sNomJPEGtmp = Replace(sNomJPEG, "*", voirAussi, , , vbTextCompare)
                sNomJPEGcomp = Replace(sFileJpeg, "*", voirAussi, , , vbTextCompare)
                Try
                    Rename(sNomJPEGtmp, sNomJPEGcomp)
                    If Len(sNomJPEGtmp2) = 0 Then sNomJPEGtmp2 = sNomJPEGcomp
                Catch ex As Exception
                    If i > 1 Then Exit For 'Fin de la transformation
                End Try
            Next i
            PDFtoJpeg = sNomJPEGtmp2
        Else
            PDFtoJpeg = "" ' Aucun retour...
        End If


    End Function

    '--------------------------------------------------------------------------------
    ' Version de l'application dans TITLE? 
    '--------------------------------------------------------------------------------
    Private Sub WebBrowser1_StatusTextChanged(sender As Object, e As EventArgs) Handles WebBrowser1.StatusTextChanged
        ' Runs once per session, until a non-empty version has been read.
        If appVersion = "" Then
            'Les autres requêtes (getFileByName) ont la même variable de retour
            '   Mais pas la variable version d'affichage...
            '----------------------------------------------------------------------------------------------
            Try
                appVersion = WebBrowser1.Document.GetElementById("version").InnerHtml
                If appVersion <> "" Then
                    Me.Cursor = Cursors.Default
                    ' Underscores become dots, e.g. name "Plan" with version "1_4" gives "Plan
                    ' [1.4]".
                    title = appName & " [" & appVersion.Replace("_", ".") & "]"
                    Me.Text = title
                End If
            Catch ex As Exception
                appVersion = ""
                ' ne rien faire...
            End Try
        End If
    End Sub

    '--------------------------------------------------------------------------------
    ' Message de fermeture
    '--------------------------------------------------------------------------------
    Private Sub webAppContainer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' autoSave runs before the question, whatever the answer. DefaultButton2 makes No the
        ' default, so pressing Enter cancels the close.
        WebBrowser1.Document.InvokeScript("autoSave")
        If MsgBox("Avant de quitter l'application, assurez-vous de bien avoir enregistré votre projet. Confirmez-vous la sortie ?",
               MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Me.Text) = MsgBoxResult.No Then
            e.Cancel = True
        End If
    End Sub
    ''' <summary>
    ''' Changes only the caption; callers set the cursor themselves.
    ''' </summary>
    Private Sub setWait(ByVal bVisible As Boolean)
        If bVisible Then
            Me.Text = "ATTENTION >>>>> opération en cours, merci de patienter..." ' On y va...
        Else
            Me.Text = title

        End If
    End Sub
End Class
