''' <summary>
''' Answers MakePdf.axd with the PDF of the orders report: the data is the posted XML, or the
''' sample data file when nothing is posted, and the request's Template picks the template.
''' </summary>
Public Class MakePdfHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        For Each sKey As String In ConfigurationManager.AppSettings
            context.Application("rdConstant-" & sKey) = ConfigurationManager.AppSettings(sKey)
        Next

        Dim xmlDefinition As New XmlDocument
        xmlDefinition.Load(context.Server.MapPath("~/_Definitions/Orders.xml"))
        Dim sPdfFolder As String = context.Server.MapPath("~/rdDownload")
        Directory.CreateDirectory(sPdfFolder)
        Dim sPdfFilename As String = Path.Combine(sPdfFolder, Guid.NewGuid.ToString & ".pdf")
        xmlDefinition.DocumentElement.SetAttribute("PdfFormOutputFilename", sPdfFilename)

        Dim xmlData As Stream
        If context.Request.ContentLength > 0 Then
            xmlData = New MemoryStream
            context.Request.InputStream.CopyTo(xmlData)
        Else
            xmlData = New FileStream(context.Server.MapPath("~/_DataXMLs/Orders.xml"), FileMode.Open, FileAccess.Read)
        End If
        Dim oReport As New rdXslFoTemplate.rdXslFoTemplate
        oReport.MakePDF(CType(xmlDefinition.SelectSingleNode("/Report/XslFo"), XmlElement), xmlData)

        context.Response.ContentType = "application/pdf"
        context.Response.WriteFile(sPdfFilename)
    End Sub
End Class
