''' <summary>
''' MakePDF through the example site that example/serve.sh serves at RD_EXAMPLE_URL.
''' </summary>
Public Class ExampleSiteTests
    ''' <summary>
    ''' Each test appends a template file name to this URL, so the name arrives at the handler as
    ''' its Template query value.
    ''' </summary>
    Private Shared ReadOnly sMakePdfUrl As String = Environment.GetEnvironmentVariable("RD_EXAMPLE_URL") & "/MakePdf.axd?Template="

    ''' <summary>
    ''' Saves the PDF to a temporary file and runs pdftotext with "-" as the output, so the
    ''' extracted text comes back on standard output; redirecting that output requires
    ''' UseShellExecute to be False.
    ''' </summary>
    Private Shared Function PdfText(ByVal bPdf As Byte()) As String
        Dim sPdfFilename As String = Path.GetTempFileName()
        File.WriteAllBytes(sPdfFilename, bPdf)
        Dim oStart As New ProcessStartInfo("pdftotext", sPdfFilename & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using oProcess As Process = Process.Start(oStart)
            Return oProcess.StandardOutput.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub MakesPdfOfSampleDataWithParameterAndChart()
        ' No body is sent, so the request's ContentLength is zero and the handler reads the sample
        ' data file instead of posted XML.
        Dim bPdf As Byte() = New WebClient().DownloadData(sMakePdfUrl & "orders.xsl")
        Dim sText As String = PdfText(bPdf)
        Assert.Contains("Orders by Region", sText)
        Assert.Contains("Harbour Foods, North: 1200", sText)
        Assert.Contains("Mill Street Bakery, West: 430", sText)
        ' A chart is an image and adds no text for pdftotext to find, so the raw bytes, read as
        ' ASCII, are searched for an image object instead.
        Assert.Contains("/Subtype /Image", Encoding.ASCII.GetString(bPdf))
        ' The template keeps its chart's ID for the next run.
        Assert.Contains("url('rdOrdersChart')", File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("RD_EXAMPLE_SITE"), "_Templates", "orders.xsl")))
    End Sub

    <Fact>
    Public Sub MakesPdfOfPostedXml()
        Dim oClient As New WebClient
        oClient.Headers(HttpRequestHeader.ContentType) = "text/xml"
        ' UploadData posts the XML as the body, so ContentLength is positive and the handler
        ' copies this body into a MemoryStream as the report data.
        Dim sText As String = PdfText(oClient.UploadData(sMakePdfUrl & "orders.xsl", Encoding.UTF8.GetBytes("<Orders><Order Customer=""Posted Customer"" Region=""East"" Amount=""7"" /></Orders>")))
        Assert.Contains("Posted Customer, East: 7", sText)
        ' Shows that the sample file's rows were not used alongside the posted data.
        Assert.DoesNotContain("Harbour Foods", sText)
    End Sub

    <Fact>
    Public Sub AnswersAnUnknownTemplateWithTheError()
        ' WebClient throws WebException on an error status, and the page's body is read from
        ' ex.Response; the message is HTML-encoded, hence the &quot; entities.
        Dim ex As WebException = Assert.Throws(Of WebException)(Function() New WebClient().DownloadData(sMakePdfUrl & "missing.xsl"))
        Using oReader As New StreamReader(ex.Response.GetResponseStream())
            Assert.Contains("Template File &quot;missing.xsl&quot; does not exist.", oReader.ReadToEnd())
        End Using
    End Sub
End Class
