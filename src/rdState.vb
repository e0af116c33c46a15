''' <summary>
''' What the library reads of the web application it runs in: its folders, the attributes of
''' a report definition, and the values of tokens from the current request.
''' </summary>
Friend Class rdState
    ''' <summary>
    ''' The application's physical folder, without a closing separator.
    ''' </summary>
    Friend Shared Function sGetPhysicalPath() As String
        Return HttpRuntime.AppDomainAppPath.TrimEnd("\"c, "/"c)
    End Function

    Friend Shared Function GetSlash() As String
        Return Path.DirectorySeparatorChar.ToString
    End Function

    ''' <summary>
    ''' The attribute's value, or sDefault where it is missing or empty.
    ''' </summary>
    Friend Function sGetAttribute(ByVal xmlElement As XmlElement, ByVal sName As String, ByVal sDefault As String) As String
        Dim sValue As String = xmlElement.GetAttribute(sName)
        If sValue = "" Then Return sDefault
        Return sValue
    End Function

    ''' <summary>
    ''' Replaces each Request, Session, Cookie and Constant token with its value from the
    ''' current request. Tokens of other types stay as they are. The other parameters carry
    ''' context that no caller sets.
    ''' </summary>
    Friend Function sReplaceTokens(ByVal sText As String, ByVal bUnsetFlag1 As Boolean, ByVal oUnsetContext1 As Object, ByVal sUnsetContext As String, ByVal bUnsetFlag2 As Boolean, ByVal oUnsetContext2 As Object, ByVal bUnsetFlag3 As Boolean, ByVal bUnsetFlag4 As Boolean, ByVal oUnsetContext3 As Object) As String
        Dim oContext As HttpContext = HttpContext.Current
        For Each tkn As Tokenizer.Token In New Tokenizer(sText).Tokens
            Dim oValue As Object
            Select Case tkn.Type
                Case "Request"
                    oValue = oContext.Request(tkn.Name)
                Case "Session"
                    oValue = oContext.Session(tkn.Name)
                Case "Cookie"
                    Dim oCookie As HttpCookie = oContext.Request.Cookies(tkn.Name)
                    oValue = If(oCookie Is Nothing, Nothing, oCookie.Value)
                Case "Constant"
                    oValue = oContext.Application("rdConstant-" & tkn.Name)
                Case Else
                    Continue For
            End Select
            sText = sText.Replace(tkn.Text, oValue & "")
        Next
        Return sText
    End Function

    ''' <summary>
    ''' The application's rdDataCache folder, made when missing.
    ''' </summary>
    Friend Function DataCacheLocation(ByVal oUnsetContext As Object) As String
        Return sAppFolder("rdDataCache")
    End Function

    ''' <summary>
    ''' A new unique file in the application's rdDownload folder: sFilename is its physical
    ''' path, sUrl the application-relative one. The extension comes without its dot.
    ''' </summary>
    Friend Shared Sub MakeTempDownloadFilename(ByVal sExtension As String, ByRef sUrl As String, ByRef sFilename As String, ByVal oUnsetContext As Object, ByVal bUnsetFlag As Boolean)
        Dim sName As String = Guid.NewGuid.ToString & "." & sExtension
        sFilename = sAppFolder("rdDownload") & Path.DirectorySeparatorChar & sName
        sUrl = "rdDownload/" & sName
    End Sub

    ''' <summary>
    ''' The same for an export file, whose extension comes with its dot.
    ''' </summary>
    Friend Shared Sub MakeTempExportDownloadFilename(ByVal sExtension As String, ByRef sUrl As String, ByRef sFilename As String)
        MakeTempDownloadFilename(sExtension.TrimStart("."c), sUrl, sFilename, Nothing, False)
    End Sub

    Private Shared Function sAppFolder(ByVal sName As String) As String
        Dim sFolder As String = sGetPhysicalPath() & Path.DirectorySeparatorChar & sName
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function
End Class
