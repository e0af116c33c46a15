''' <summary>
''' Checks token handling in two ways. sReplaceTokens runs against a hand-built HttpContext that
''' holds a query string, a cookie, session state and an application constant. The Tokenizer is also
''' tested directly for its parsed parts, nested tokens, overlong tokens, duplicate filtering and
''' quote flags.
''' </summary>
Public Class TokenTests
    Private Shared Function ReplaceTokens(ByVal sText As String) As String
        ' All context parameters are False, Nothing or empty, since sReplaceTokens reads only
        ' sText and HttpContext.Current.
        Return New rdState().sReplaceTokens(sText, False, Nothing, "", False, Nothing, False, False, Nothing)
    End Function

    <Fact>
    Public Sub ReplacesRequestSessionCookieAndConstantTokensAndLeavesOtherTypes()
        Dim oRequest As New HttpRequest("", "http://localhost/MakePdf.axd", "Template=orders.xsl")
        oRequest.Cookies.Add(New HttpCookie("Region", "North"))
        HttpContext.Current = New HttpContext(oRequest, New HttpResponse(TextWriter.Null))
        ' Session tokens read HttpContext.Session, so a session container is attached before the
        ' next line writes to it.
        SessionStateUtility.AddHttpSessionStateToContext(HttpContext.Current, New HttpSessionStateContainer("id", New SessionStateItemCollection, New HttpStaticObjectsCollection, 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current.Session("User") = "ann"
        ' The rdConstant- prefix is the key form under which MakePdfHandler stores app settings
        ' and Constant tokens are looked up.
        HttpContext.Current.Application("rdConstant-Folder") = "cfg"

        ' @Request.Missing~ has no value, so Nothing & "" gives an empty string and leaves the
        ' space before the dot, while the Data token keeps its text.
        Assert.Equal("orders.xsl ann North cfg @Data.Amount~ .", ReplaceTokens("@Request.Template~ @Session.User~ @Cookie.Region~ @Constant.Folder~ @Data.Amount~ @Request.Missing~."))
    End Sub

    <Fact>
    Public Sub TokenizerReadsEncodingsAndNestedTokens()
        Dim tkn As Tokenizer.Token = New Tokenizer("@Request!Html!Url.Id~").Tokens(0)
        Assert.Equal("Request", tkn.Type)
        Assert.Equal({"Html", "Url"}, tkn.Encodings)
        Assert.Equal("Id", tkn.Name)

        ' The token reported is the inner Request one, flagged NestedToken.
        tkn = New Tokenizer("@Data.@Request.Id~").Tokens(0)
        Assert.True(tkn.NestedToken)
        Assert.Equal("Request", tkn.Type)
        Assert.Equal("@Request.Id~", tkn.Text)
    End Sub

    <Fact>
    Public Sub TokenizerRejectsATokenWithoutItsEnd()
        ' A token name of 500 characters makes the constructor throw.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New Tokenizer("@Request." & New String("x"c, 500) & "~"))
        Assert.Contains("too long", ex.Message)
    End Sub

    <Fact>
    Public Sub TokenizerKeepsUniqueValuesAndMarksBracketingQuotes()
        ' Duplicate tokens are counted separately unless bUniqueValuesOnly is set.
        Assert.Equal(2, New Tokenizer("@Request.A~ @Request.A~").Tokens.Length)
        Assert.Equal(1, New Tokenizer("@Request.A~ @Request.A~", bUniqueValuesOnly:=True).Tokens.Length)

        Dim tkns As Tokenizer.Token() = New Tokenizer("a='@Request.A~' b=""@Request.B~"" c=@Request.C~", LookForBracketingQuotes:=True).Tokens
        Assert.True(tkns(0).SingleQuoted)
        Assert.True(tkns(1).DoubleQuoted)
        Assert.False(tkns(2).SingleQuoted Or tkns(2).DoubleQuoted)
    End Sub
End Class
