''' <summary>
''' Writes an XML feed that lists the page images rendered from a PDF, then either shows them in an
''' embedded browser page or, when no page image exists, hands one image path straight to listeners.
''' loadPDFpages writes the feed and stores the PDF base name in WebBrowser1.Tag. The Navigating
''' handler reads that tag back when a page link is clicked, so loadPDFpages must run first. Both
''' paths hide the form and raise launchRaster with a JPEG path.
''' </summary>
Public Class pdfPageSelector
    Event launchRaster(jpeg As String)
    Event exitForm()
    Public Function loadPDFpages(pdf As String) As Boolean
        Dim i As Integer
        Dim xmlFile, jpeg As String

        Dim scrollerWidth As Single = 500
        Dim scrollerHeight As Single = 700
        ' Removes ".pdf" case-insensitively, so "Report.PDF" becomes "Report", the prefix of the
        ' page image names.
        pdf = Replace(pdf, ".pdf", "", , , CompareMethod.Text)
        '-----------------------------------------------------------
        ' Write the XML feed file
        xmlFile = Application.StartupPath & "\nav\pdfpages.xml"
        Dim TitleData As Long = FreeFile()
        FileOpen(TitleData, xmlFile, OpenMode.Output)
        ' toXml turns every _' into a double quote, so these literals can carry attribute quotes.
        toXml(TitleData, "<?xml version=_'1.0_' encoding=_'ISO-8859-1_' ?>")
        toXml(TitleData, "<news_ticker>")
        '-----------------------------------------------------------
        ' XML scroller and ticker Configuration Settings
        toXml(TitleData, "<settings totalWidth=_'" & 2 * scrollerWidth & _
                        "_' totalHeight=_'" & scrollerHeight + 35 & _
                        "_' contentWidth=_'" & scrollerWidth & _
                        "_' contentHeight=_'" & scrollerHeight & _
                        "_' scrollerWidth=_'" & scrollerWidth + 1 & _
                        "_' scrollerHeight=_'" & scrollerHeight & _
                        "_' switchColumns=_'1_' algn=_'0_' blurme=_'1_' ></settings>")
        toXml(TitleData, "<items>")
        ' File Read Loop
        Dim imgCount = 0
        ' Pages are looked up as prefix plus a four-digit index, such as Report0001.jpg. The scan
        ' stops at the first missing number or after page 100, so a gap ends the list.
        For i = 1 To 100
            jpeg = Dir(Application.StartupPath & "\pdf2Jpeg\" & pdf & Format(i, "0000") & ".jpg")
            If Len(jpeg) = 0 Then
                Exit For
            End If
            toXml(TitleData, "<news title=_'page " & i & "_'")
            toXml(TitleData, "subtitle=_'_cliquez ici pour visualiser la page_'")
            toXml(TitleData, "picture=_'../pdf2Jpeg/" & jpeg & "_'")
            toXml(TitleData, "date=_'_'")
            toXml(TitleData, "bigTitle=_'" & pdf & " page " & i & "_'")
            toXml(TitleData, "bigPicture=_'../pdf2Jpeg/" & jpeg & "_'>")
            toXml(TitleData, "<description><![CDATA[<p></p>")
            ' The pdfpage-N link is caught by WebBrowser1_Navigating and never actually loaded.
            toXml(TitleData, "<b>>>>>>  </b> <a target=_'_parent_' href= _'pdfpage-" & i & "_'><u>cliquez ici pour charger cette page</u></a>")
            toXml(TitleData, "]]>")
            toXml(TitleData, "</description>")
            toXml(TitleData, "</news>")
            imgCount += 1
        Next
        toXml(TitleData, "</items>")
        toXml(TitleData, "</news_ticker>")
        FileClose(TitleData)
        If imgCount > 0 Then
            scrollerWidth = 2 * scrollerWidth + 20
            ' The Navigating handler rebuilds the page file names from this tag.
            WebBrowser1.Tag = pdf
            WebBrowser1.Navigate(Application.StartupPath & "\nav\pdfbrowser.html")
            WebBrowser1.Visible = True
            Return True
        Else
            jpeg = Replace(pdf, ".pdf", ".jpg", , , CompareMethod.Text)
            Hide()
            ' With no page images, the path is the base name plus ".jpg", for example
            ' pdf2Jpeg\Report.jpg.
            RaiseEvent launchRaster(Application.StartupPath & "\pdf2Jpeg\" & jpeg & ".jpg")
            Return False
        End If
    End Function

    Private Sub toXml(hfile As Long, xml As String)
        xml = Replace(xml, "_'", Chr(34), , , CompareMethod.Text)
        PrintLine(hfile, xml)
    End Sub

    Private Sub WebBrowser1_Navigating(sender As Object, e As System.Windows.Forms.WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        Dim url As String = e.Url.AbsolutePath
        Dim pos As Long = InStr(1, url, "pdfpage-", CompareMethod.Text)
        If pos > 0 Then
            ' The offset of 8 skips "pdfpage-", and Val reads the leading digits, so
            ' ".../pdfpage-12" gives 12, which becomes Report0012.jpg.
            pos = Val(Mid(url, pos + 8))
            e.Cancel = True
            Dim pdf As String = WebBrowser1.Tag
            Dim jpeg = Application.StartupPath & "\pdf2Jpeg\" & pdf & Format(pos, "0000") & ".jpg"
            Hide()
            RaiseEvent launchRaster(jpeg)
        End If
    End Sub

    Private Sub pdfPageSelector_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Listeners are told about every close, including one started by the user.
        RaiseEvent exitForm()
    End Sub
End Class
