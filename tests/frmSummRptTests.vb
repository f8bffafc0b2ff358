''' <summary>
''' Requests the page from the program as ./start serves it, with data.sql loaded.
''' </summary>
Public Class frmSummRptTests
    ''' <summary>
    ''' The PORT environment variable picks the server's port; when it is unset, the test uses 8080.
    ''' </summary>
    Private ReadOnly strPage As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/frmSummRpt.aspx"

    <Fact>
    Public Sub PdfCountsSmsSentInRangeByGroup()
        Dim objClient As New WebClient
        ' The PDF is saved to disk because pdftotext below reads it from that file.
        File.WriteAllBytes("SMSSumm.pdf", objClient.DownloadData(strPage & "?dteDateFr=2026-03-01&dteDateTo=2026-03-31"))
        Assert.Equal("application/pdf", objClient.ResponseHeaders("Content-Type").ToLower())
        Assert.Equal("inline; filename=SMSSumm.pdf", objClient.ResponseHeaders("content-disposition"))

        Dim objPdfToText = Process.Start(New ProcessStartInfo("pdftotext", "-layout SMSSumm.pdf -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Splitting each line on whitespace and joining the pieces with single spaces collapses
        ' the column padding that -layout produces; lines left empty are then dropped.
        Dim lstLines = objPdfToText.StandardOutput.ReadToEnd().Split({vbLf}, StringSplitOptions.None).
            Select(Function(x) String.Join(" ", x.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))).
            Where(Function(x) x <> "")
        ' The two parameter lines come first, followed by the table's header row and one line per
        ' data row.
        Assert.Equal({"strDateFr: 2026-03-01", "strDateTo: 2026-03-31", "Category Count PHeader",
                      "MALAYSIA 2 123", "MALAYSIA 1 198", "OTHER COUNTRIES 1 SINGAPORE", "UNKNOWN 1 9991"}, lstLines)
    End Sub

    <Fact>
    Public Sub TextThatIsNotADateGivesServerError()
        ' WebClient raises WebException on a 500 response, so the status and content type are read
        ' from the exception's Response.
        Dim objError = Assert.Throws(Of WebException)(Function() New WebClient().DownloadData(strPage & "?dteDateFr=notadate&dteDateTo=2026-03-31"))
        Dim objResponse = CType(objError.Response, HttpWebResponse)
        Assert.Equal(HttpStatusCode.InternalServerError, objResponse.StatusCode)
        Assert.DoesNotContain("pdf", objResponse.ContentType.ToLower())
    End Sub
End Class
