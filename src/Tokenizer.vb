Option Explicit On
Option Strict On
Imports System.Text
Imports System.Text.RegularExpressions

Friend Class Tokenizer

#Region "  Structure "
    Friend Structure Token
        Dim Text As String
        Dim Type As String
        Dim SubType As String
        Dim Name As String
        Dim DoubleQuoted As Boolean
        Dim SingleQuoted As Boolean
        Dim NestedToken As Boolean
        Dim Encodings() As String
    End Structure
#End Region

#Region "  Variables "
    Private sUniqueTokenList As String = ""
    Public Tokens(-1) As Token  'the array of tokens
#End Region

#Region "  Constructors "
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Create a new instance of Tokenizer
    ''' </summary>
    ''' <param name="TokenString">String to parse</param>
    ''' <param name="MaxTokens">Max Number to search for</param>
    ''' <param name="LookForBracketingQuotes">Whether to look for closing/opening quotes</param>
    ''' <param name="TokenList">list of token types to look for</param>
    ''' <param name="bUniqueValuesOnly">whether to exclude duplicate tokens</param>
    ''' -----------------------------------------------------------------------------
    Friend Sub New(ByVal TokenString As String, _
                   Optional ByVal MaxTokens As Integer = 999999, _
                   Optional ByVal LookForBracketingQuotes As Boolean = False, _
                   Optional ByVal TokenList As String() = Nothing, _
                   Optional ByVal bUniqueValuesOnly As Boolean = False)

        ' Null, empty or @-free input leaves Tokens as an empty array rather than Nothing.
        If IsNothing(TokenString) Then Exit Sub
        If TokenString.Length = 0 Then Exit Sub
        If Not TokenString.Contains("@") Then Exit Sub

        Dim M As System.Text.RegularExpressions.Match
        Dim sToken As String
        If IsNothing(TokenList) Then
            'these tokens should not contain ~ or double periods, cannot allow
            sToken = "Application|Constant|ConstantJScript|ConstantJScriptLink|Constants|" & _
                "ConstantsJScript|ConstantsJScriptLink" & _
                "|Data|DataJScriptLink|DataJScriptParam|DataJScript|DataJScriptXml|DataHrefLink|DataIndex|Date|Function|Functions" & _
                "|Session|SessionHtmlEncoded|SessionXmlEncoded|SessionJScript|SessionJScriptLink" & _
                "|Cookie|CookieJScript|CookieJScriptLink" & _
                "|LinkParams|Repeat" & _
                "|Request|RequestHtmlEncoded|RequestHrefLink|RequestJScript|RequestJScriptLink|RequestJScriptFormLink|RequestJScriptProcessLink|RequestXmlEncoded|RequestJScriptXml|RequestJScriptAppDevLink" & _
                "|SingleQuote|SingleQuoteXmlEncoded|CommaDelimitNumbers|CommaDelimitText" & _
                "|Task|Summary|Procedure" & _
                "|Local|LocalJScript|LocalJScriptLink|LocalJScriptButton|LocalHtmlEncoded|LocalXmlEncoded|LocalJScriptXml|LocalHrefLink"
        Else
            sToken = Join(TokenList, "|")
        End If
        ' Matches @, a listed type, either "!encodings." or ".", then non-~ characters up to a
        ' closing ~, e.g. "@Request.Id~" or "@Request!Html.Id~".
        sToken = "(@(" & sToken & ")(\!.+?\.|\.)[^~]+~)"


        Dim nCtr As Integer
        If MaxTokens = 1 Then
            M = Regex.Match(TokenString, sToken, RegexOptions.None)
            If M.Success Then
                subAddToken(TokenString, M.Value, M.Index, LookForBracketingQuotes, bUniqueValuesOnly)
            End If
        Else
            Dim MC As MatchCollection
            MC = Regex.Matches(TokenString, sToken, RegexOptions.None)
            For Each M In MC
                subAddToken(TokenString, M.Value, M.Index, LookForBracketingQuotes, bUniqueValuesOnly)
                ' Matches are counted even when skipped as duplicates, so MaxTokens limits
                ' matches examined, not tokens kept.
                nCtr += 1
                If nCtr >= MaxTokens Then Exit For
            Next
        End If
    End Sub

    ''' <summary>
    ''' cap token length, make sure it has ending tilda when adding in sub instead of in constructor
    ''' </summary>
    Private Sub subAddToken(ByRef TokenString As String, _
                            ByVal sMatchValue As String, _
                            ByVal nMatchIndex As Integer, _
                            ByVal LookForBracketingQuotes As Boolean, _
                            ByVal bUniqueValuesOnly As Boolean)

        ' A match over 500 characters usually means a missing ~, so the pattern ran on to a
        ' later one.
        If sMatchValue.Length > 500 Then Throw New Exception("A Token variable is too long.  Make sure it has an ending """ & "~" & """. It is """ & sMatchValue & """.")

        If bUniqueValuesOnly = True Then
            'check for duplicate values
            If Me.sUniqueTokenList.IndexOf(sMatchValue) <> -1 Then Exit Sub
            Me.sUniqueTokenList += sMatchValue
        End If

        'split off first part of the token to get type and sub-type
        ReDim Preserve Me.Tokens(Me.Tokens.Length)
        Dim nTokens As Integer = Me.Tokens.Length - 1
        Me.Tokens(nTokens).Text = sMatchValue
        ' Part 0 is @Type with optional !encodings. For "@Request!Html!Url.Id~", Encodings is
        ' {"Html","Url"} and Type is "Request".
        Dim sLeft As String() = sMatchValue.Split("."c)
        If sLeft(0).Contains("!") Then
            Dim sParts As String() = sLeft(0).Split("!"c)
            ReDim Me.Tokens(nTokens).Encodings(sParts.Length - 2)
            For nCtrEncoding As Integer = 1 To sParts.Length - 1
                Me.Tokens(nTokens).Encodings(nCtrEncoding - 1) = sParts(nCtrEncoding)
            Next
            Me.Tokens(nTokens).Type = sParts(0).Substring(1)
        Else
            ' No encodings gives an empty array, not Nothing.
            ReDim Me.Tokens(nTokens).Encodings(-1)
            Me.Tokens(nTokens).Type = sLeft(0).Substring(1)
        End If
        ' Every Data* type has no SubType. Name is everything after the first "." minus the ~,
        ' so "@Data.A.B~" gives Name "A.B".
        If Me.Tokens(nTokens).Type.StartsWith("Data") Then
            'DataTypes is named name without the subtype token
            If sLeft(1).StartsWith("@") Then
                'This is a not yet processed nested token variable
                Dim ToknzrNested As New Tokenizer(sMatchValue.Substring(6))
                If ToknzrNested.Tokens.Length = 1 Then
                    'Make sure to copy everything or update and set the nested token to true
                    Me.Tokens(nTokens) = ToknzrNested.Tokens(0)
                    Me.Tokens(nTokens).NestedToken = True
                    Exit Sub
                End If
            Else
                Me.Tokens(nTokens).SubType = ""
                Me.Tokens(nTokens).Name = sMatchValue.Substring(sMatchValue.IndexOf(".") + 1)
                Me.Tokens(nTokens).Name = Me.Tokens(nTokens).Name.Substring(0, Me.Tokens(nTokens).Name.Length - 1)
            End If
        Else
            'check to make sure sMatchValue does not contain a nested start and a nested end token so something like this is not matched
            'They have a nested quote when the @Data.[@Repeat.Procedure.Attribute[''].].~ statement has a closing bracket after the nested quote
            If sLeft.Length = 3 AndAlso sMatchValue.Contains("].[") = False Then
                Me.Tokens(nTokens).SubType = sLeft(1)
                Me.Tokens(nTokens).Name = sLeft(2).Substring(0, sLeft(2).Length - 1)
                ' A SubType holding @ is an unresolved inner token and is reparsed with the
                ' Name and a closing ~ appended.
                If Me.Tokens(nTokens).SubType.Contains("@") Then
                    Dim ToknzrNested As New Tokenizer(Me.Tokens(nTokens).SubType & "." & Me.Tokens(nTokens).Name & "~")
                    If ToknzrNested.Tokens.Length = 1 Then
                        'Make sure to copy everything or update and set the nested token to true
                        Me.Tokens(nTokens) = ToknzrNested.Tokens(0)
                        Me.Tokens(nTokens).NestedToken = True
                        Exit Sub
                    End If
                End If
            Else
                Me.Tokens(nTokens).SubType = ""
                Me.Tokens(nTokens).Name = sMatchValue.Substring(sMatchValue.IndexOf(".") + 1)
                Me.Tokens(nTokens).Name = Me.Tokens(nTokens).Name.Substring(0, Me.Tokens(nTokens).Name.Length - 1)
            End If

        End If
        ' Needs a character on both sides of the match, the same quote on each.
        ' "'@Request.Id~'" is marked SingleQuoted. A token at position 0 or at the end of the
        ' string is never marked.
        If LookForBracketingQuotes = True AndAlso nMatchIndex > 0 Then
            Dim nEndPos As Integer = nMatchIndex + sMatchValue.Length
            If nEndPos < TokenString.Length Then
                If TokenString(nMatchIndex - 1) = Chr(34) AndAlso TokenString.Substring(nEndPos, 1) = Chr(34) Then
                    Me.Tokens(Me.Tokens.Length - 1).DoubleQuoted = True
                ElseIf TokenString(nMatchIndex - 1) = "'" AndAlso TokenString.Substring(nEndPos, 1) = "'" Then
                    Me.Tokens(Me.Tokens.Length - 1).SingleQuoted = True
                End If
            End If
        End If
    End Sub
#End Region

End Class
