' Produces a PDF by running fop.bat over an XML data file and an XSL-FO template. subInitialize
' must run first: it sets the output PDF path and the template path, which MakePDF reads later. If
' the definition has XslFoChart children, each chart is rendered to a jpg through rdChart2.aspx.
' Its ImageID text in the template is replaced with the image file name, and the result is written
' to a new template file in the data cache. The data stream is then turned into a file, the Java
' version is checked, and fop.bat runs with any parameters and config file. Its error output is
' logged, and the run counts as successful only if a non-empty PDF exists afterwards.
#Region " Imports "
Imports System
Imports System.Math
Imports System.Xml
Imports System.Web
Imports System.IO
Imports System.Web.HttpContext
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
#End Region

Public Class rdXslFoTemplate
#Region " General Report Definition Variables "
    ''' <summary>
    ''' Output PDF path, taken from the root element's PdfFormOutputFilename after token
    ''' replacement; checked for existence and size after fop.bat runs.
    ''' </summary>
    Private msPdfFormOutputFilename As String
    ''' <summary>
    ''' Holds the resolved template path at first; MakePDF swaps in the substituted copy when charts
    ''' are present.
    ''' </summary>
    Private sXslFoTemplateFilename As String
    Private st As New rdState
#End Region
    Public Sub MakePDF(ByVal xmlFormDefinition As XmlElement, ByVal xmlDataStream As Stream)
        ' Sets both path fields used below and throws if either cannot be resolved.
        subInitialize(xmlFormDefinition)

        'see if we need to parse form subsections
        'process each rdFormChart XML element
        Dim lsEle As XmlNodeList = xmlFormDefinition.SelectNodes("XslFoChart")
        ' The template is read and rewritten only when charts exist; otherwise the resolved
        ' template file is passed to fop.bat as it is.
        If lsEle.Count <> 0 Then
            Dim xmlXslFoTemplate As New XmlDocument
            xmlXslFoTemplate.Load(sXslFoTemplateFilename)

            ' Substitution works on the OuterXml text, so String.Replace changes every occurrence
            ' of an ImageID anywhere in the template, attributes included.
            Dim s As String = xmlXslFoTemplate.OuterXml
            Dim eleLoopChart As XmlElement = Nothing
            ' s is passed ByRef, so each chart's replacement builds on the previous ones.
            For Each eleLoopChart In lsEle
                Me.subGetChartImage(eleLoopChart, s)
            Next

            ' The substituted text goes to a new file of this run in the data cache, because FOP
            ' receives the template by file name, not by content. The template itself stays as it is.
            sXslFoTemplateFilename = st.DataCacheLocation(Nothing) & Path.DirectorySeparatorChar & "XslFoTemplate-" & Guid.NewGuid.ToString() & ".xsl"
            Dim sw As New StreamWriter(sXslFoTemplateFilename)
            sw.Write(s)
            sw.Close()
        End If

        Dim tempXmlDataFilename As String = ""
        Dim PDFOutStream As String = ""

        ' If a FileStream then no need to write another file, and hence don't need to delete one; however, need to close the Stream in Read mode.
        If xmlDataStream.GetType.Name = "FileStream" Then
            ' Closing the FileStream lets the separate fop process read the file; its path is used
            ' directly, so no copy is made.
            xmlDataStream.Close()
            tempXmlDataFilename = CType(xmlDataStream, FileStream).Name
            xmlDataStream.Close()
            xmlDataStream.Dispose()
        Else
            ' StreamToFile copies a MemoryStream to a temporary export file and returns Nothing
            ' for any other stream type.
            tempXmlDataFilename = StreamToFile(xmlDataStream)
        End If

        Try
            'Confirm Java 1.3 or later exists
            Dim JavaStartInfo As ProcessStartInfo
            ' "java -version" prints its version text to standard error, which is why that stream
            ' is redirected and read.
            JavaStartInfo = New ProcessStartInfo("java.exe", "-version")
            JavaStartInfo.UseShellExecute = False
            JavaStartInfo.RedirectStandardError = True
            JavaStartInfo.WorkingDirectory = rdState.sGetPhysicalPath
            Try
                Dim JavaProcess As Process = Process.Start(JavaStartInfo)
                Dim JavaReader As StreamReader = JavaProcess.StandardError
                Dim JavaCheck As String = JavaReader.ReadToEnd
                JavaReader.Close()
                JavaProcess.Close()

                ' The version is read from a fixed offset: 'java version "1.8.0_281"' gives
                ' Substring(14, 3) = "1.8", which parses as 1.8 and passes the 1.3 check.
                If JavaCheck.ToLower.StartsWith("java version") Then
                    'At this point just look for 1.3 or later
                    Dim jcv As String = JavaCheck.Substring(14, 3)
                    Dim dv As Double = Double.Parse(jcv, System.Globalization.CultureInfo.InvariantCulture)
                    If dv < 1.3 Then
                        Throw New Exception("The Java Runtime Environment 1.3 or later is required to use the to use the XSL-FO element. Version " & JavaCheck & " was found.")
                    End If
                ElseIf JavaCheck.IndexOf("1.6") > -1 AndAlso JavaCheck.IndexOf("1.7") <= -1 Then
                Else
                    Throw New Exception("The Java Runtime Environment 1.3 or later is required to use the to use the XSL-FO element. " & JavaCheck & " was found")
                End If
            Catch ex As Exception
                ' Every failure in this block is rewrapped with "Unable to run java", including
                ' the version exceptions thrown above.
                Throw New Exception("Unable to run java " & ex.Message)
            End Try

            'Verify presence of fop.bat
            Dim FopPath As String = rdState.sGetPhysicalPath() & "\bin\fop\fop.bat"

            ' The fop.bat path is built from the physical application path with backslashes.
            If Not IO.File.Exists(FopPath) Then
                Throw New Exception("Fop is not installed in \bin\fop\fop.bat")
            End If

            'Process any XslFoParams as <params>
            Dim oParamList As XmlNodeList = xmlFormDefinition.SelectNodes("XslFoParams")
            Dim paramstring As String = ""
            If oParamList.Count > 0 Then
                For Each XslFoParamElement As XmlElement In oParamList
                    For Each xa As XmlAttribute In XslFoParamElement.Attributes
                        ' Each attribute of each XslFoParams element becomes -param name "value".
                        ' Double quotes are stripped from the value so it cannot close the quoted
                        ' argument; Title="Sales Q1" gives -param Title "Sales Q1".
                        paramstring &= " -param " & xa.Name & " " & Chr(34) & st.sGetAttribute(XslFoParamElement, xa.Name, "").Replace(Chr(34), "") & Chr(34)
                    Next
                Next
            End If
            ' Appending "" turns a missing application item into an empty string, which selects
            ' the default config location below.
            Dim sFopConfig As String = CStr(HttpContext.Current.Application.Item("rdConstant-rdFopXconfFolder") & "")
            If String.IsNullOrEmpty(sFopConfig) Then
                'No input for fop.xconf found
                sFopConfig = rdState.sGetPhysicalPath.Replace("\", "/") & "/_SupportFiles/fop.xconf"
            Else
                sFopConfig = sFopConfig.Replace("\", "/")
                ' Either folder form yields the same file: "C:\fop\" and "C:\fop" both become
                ' "C:/fop/fop.xconf".
                If sFopConfig.EndsWith("/") Then
                    sFopConfig &= "fop.xconf"
                Else
                    sFopConfig &= "/fop.xconf"
                End If
            End If
            ' Each path is quoted, so one with a space stays one argument.
            Dim sArguments As String = "-xml " & Chr(34) & tempXmlDataFilename & Chr(34) & " -xsl " & Chr(34) & sXslFoTemplateFilename & Chr(34) & paramstring & " -pdf " & Chr(34) & msPdfFormOutputFilename & Chr(34)
            ' The -c argument is added only when the config file exists; otherwise fop.bat runs
            ' without it.
            If IO.File.Exists(sFopConfig) Then sArguments &= " -c " & Chr(34) & sFopConfig & Chr(34)
            Dim si As ProcessStartInfo
            si = New ProcessStartInfo(FopPath, sArguments)
            si.UseShellExecute = False
            si.RedirectStandardError = True
            ' fop.bat runs with the rdDownload folder under the application as its working
            ' directory.
            si.WorkingDirectory = rdState.sGetPhysicalPath & Path.DirectorySeparatorChar & "rdDownload"
            Dim sErrorFromRunPdf As String = ""
            Dim p As Process = Nothing
            Try
                p = Process.Start(si)
                Dim srError As StreamReader
                srError = p.StandardError
                ' ReadToEnd waits until the process closes standard error; standard output is not
                ' redirected.
                sErrorFromRunPdf = srError.ReadToEnd()
                srError.Close()
            Catch ex As Exception
                Throw ex
            Finally
                ' Runs even when Process.Start fails, so any captured error text is logged;
                ' WriteToTextFile skips empty text.
                WriteToTextFile(sErrorFromRunPdf)
                System.Threading.Thread.Sleep(3000)
                'Give it time to create the first MSDN error in the write  file - under heavy load where can have more than one write - no time to figure out thread-safe and only care  about the first error anyhow - need to look into wrts that occurred when waiting for the error IO...
                If p IsNot Nothing Then p.Close()
            End Try
            ' Success is judged only by the PDF existing and being non-empty; the error text is
            ' not inspected.
            If Not IO.File.Exists(msPdfFormOutputFilename) Then
                Throw New Exception("Error creating the XSL-FO PDF output file.")
            End If
            Dim oFI As New System.IO.FileInfo(msPdfFormOutputFilename)
            Dim lsize As Long = oFI.Length
            If lsize < 1 Then
                Throw New Exception("Error creating the XSL-FO PDF output file.")
            End If
        Catch ex As Exception
            ' Any failure above reaches the caller wrapped once more, with the original as
            ' InnerException.
            Throw New Exception("Error in FO-XSL PDF generation process.", ex)
        End Try
    End Sub

    Private Sub subInitialize(ByVal xmlFormDefinition As XmlElement)
        'Get XslFoTemplate output file
        Me.msPdfFormOutputFilename = Me.st.sReplaceTokens(xmlFormDefinition.OwnerDocument.DocumentElement.GetAttribute("PdfFormOutputFilename"), False, Nothing, "", False, Nothing, False, False, Nothing)
        If Me.msPdfFormOutputFilename.Length = 0 Then
            Throw New Exception("Invalid PDF output filename.  Please report this error.")
        End If

        'Get Xsl-Fo-Template location
        Me.sXslFoTemplateFilename = Me.st.sGetAttribute(xmlFormDefinition, "XslFoTemplateFilename", "")
        ' Passes the raw attribute; token replacement and path resolution happen in
        ' subSetInputTemplateFilename.
        subSetInputTemplateFilename(sXslFoTemplateFilename)
    End Sub
    Private Sub subSetInputTemplateFilename(ByVal sFormLocation As String)
        ' The emptiness check applies to the raw attribute, before tokens are replaced.
        If sFormLocation = "" Then
            Throw New Exception("XslFo Template Filename cannot be empty. Please provide a valid Template Filename.")
        End If
        Me.sXslFoTemplateFilename = st.sReplaceTokens(sFormLocation, False, Nothing, "", False, Nothing, False, False, Nothing)
        ' A path that does not exist as given is resolved as a Template: _SupportFiles if the file
        ' is there, otherwise _Templates under the application's physical path.
        If Not IO.File.Exists(Me.sXslFoTemplateFilename) Then
            Dim sLocalPath As String = rdSupportFile.getLocalPath(Me.sXslFoTemplateFilename, rdState.sGetPhysicalPath(), rdSupportFile.SupportFileType.Template, Path.DirectorySeparatorChar, "")
            If System.IO.File.Exists(sLocalPath) Then
                Me.sXslFoTemplateFilename = sLocalPath
            Else
                Throw New System.Exception("Template File " & Chr(34) & Me.sXslFoTemplateFilename & Chr(34) & " does not exist.")
            End If
        End If
    End Sub

    Public Function WriteToTextFile(ByVal sText As String) As Object
        If String.IsNullOrEmpty(sText) Then
            Return Nothing
        Else
            ' Each call with text creates a new, uniquely named log file in the data cache; the
            ' function returns Nothing in every case.
            Dim sTextFileName As String = st.DataCacheLocation(Nothing) & Path.DirectorySeparatorChar & "FopErrorLog_" & System.Guid.NewGuid.ToString() & ".txt"
            Dim errTextWriter As New StreamWriter(sTextFileName)
            Try
                errTextWriter.Write(sText)
            Finally
                errTextWriter.Close()
            End Try
        End If
        Return Nothing
    End Function
    Private Sub subGetChartImage(ByVal eleChart As XmlElement, ByRef sXmlInput As String)
        Dim sChartImageID As String = st.sGetAttribute(eleChart, "ImageID", "")
        ' The Chart child is serialized and written to a data cache file; rdChart2.aspx receives
        ' only that file's base name.
        Dim xmlChartDef As XmlElement = CType(eleChart.SelectSingleNode("Chart"), XmlElement)
        Dim sChartDef As String = xmlChartDef.OuterXml
        ' The base name is a GUID plus a random number, with no extension; ".xml" is added only to
        ' the physical file name.
        Dim sBaseChartDefFileName As String = "ChartDef-" & Guid.NewGuid.ToString() & CType(Rnd() * 100000, Integer)
        Dim sChartDefFileName As String = st.DataCacheLocation(Nothing) & Path.DirectorySeparatorChar & sBaseChartDefFileName & ".xml"
        Dim sw As New StreamWriter(sChartDefFileName)
        sw.Write(sChartDef)
        sw.Close()

        Dim sDownloadFileName As String = ""
        Dim sDownloadURL As String = ""
        ' sDownloadFileName is used afterwards as the path of the jpg that the chart page saves.
        rdState.MakeTempDownloadFilename("jpg", sDownloadURL, sDownloadFileName, Nothing, False)

        Dim sChartRenderURL As String = "rdChart2.aspx?rdChartDef=" & sBaseChartDefFileName
        ' Server.Execute runs the chart page inside the current request and returns once it
        ' finishes; the save path is URL-encoded because it goes in the query string.
        HttpContext.Current.Server.Execute(sChartRenderURL & "&rdSaveAsFile=" & HttpContext.Current.Server.UrlEncode(sDownloadFileName))
        ' Only the part after the last backslash goes into the template; "C:\app\rdDownload\x.jpg"
        ' becomes "x.jpg".
        sXmlInput = sXmlInput.Replace(sChartImageID, sDownloadFileName.Substring(sDownloadFileName.LastIndexOf("\") + 1))
    End Sub

    ''Takes input stream and saves it to file in PDF directory
    Public Function StreamToFile(ByVal DataStream As Stream) As String

        'Create a filestream, use Read access so that DataStream Stream can read it.
        Dim sFileName As String = Nothing
        ' A FileStream already has a file, so its path is returned with nothing written.
        If DataStream.GetType.Name = "FileStream" Then
            sFileName = CType(DataStream, FileStream).Name
        ElseIf DataStream.GetType.Name = "MemoryStream" Then
            Dim sDownloadFileName As String = ""
            Dim sDownloadURL As String = ""
            rdState.MakeTempExportDownloadFilename(".xml", sDownloadURL, sDownloadFileName)
            Dim lStream As MemoryStream = CType(DataStream, MemoryStream)
            ' The caller's read position is saved here and restored in Finally, so copying the
            ' stream does not move it.
            Dim iStreamPosition As Integer = CInt(lStream.Position)

            lStream.Position = 0
            Dim f As New FileStream(sDownloadFileName, FileMode.Create, FileAccess.Write)
            Try
                lStream.WriteTo(f)
            Finally
                f.Close()
                lStream.Position = iStreamPosition
                sFileName = sDownloadFileName
            End Try
        End If

        ' Returns Nothing for any stream that is neither a FileStream nor a MemoryStream.
        Return sFileName
    End Function
End Class
