' Maps a support file name and a SupportFileType to the folder under the application path where
' that kind of file lives. getLocalPath returns a physical path built with the caller's separator,
' and getRelativeWebPath returns a forward-slash path for use from a page. Both check
' _SupportFiles first and use it whenever the file exists there. Otherwise the type picks the
' folder, and unlisted values fall back to _Templates.
Option Explicit On
Option Strict On
Imports System.Web

Friend Class rdSupportFile
    'get the physical server path for a file based on file type (stylesheet, template, include etc)
    Friend Shared Function getLocalPath(ByVal fileName As String, ByVal localAppPath As String, ByVal suppFileType As SupportFileType, ByVal slash As Char, ByVal sID As String) As String
        ' Adds a trailing separator so every concatenation below forms a valid path; for example
        ' "C:\app" becomes "C:\app\".
        If Not localAppPath.EndsWith(slash) Then localAppPath &= slash
        ' A file found in _SupportFiles wins for every type, ahead of the type-specific folder.
        If System.IO.File.Exists(localAppPath & "_SupportFiles" & slash & fileName) Then Return localAppPath & "_SupportFiles" & slash & fileName
        Select Case suppFileType
            Case SupportFileType.StyleSheet
                Return localAppPath & "_StyleSheets" & slash & fileName
            Case SupportFileType.IncHTML
                Return localAppPath & "_IncHtmls" & slash & fileName
            Case SupportFileType.Script
                ' Script is the only type checked for existence here: it tries the application's
                ' _Scripts, then the parent folder's _Scripts, and otherwise throws with sID in
                ' the message.
                If System.IO.File.Exists(localAppPath & "_Scripts" & slash & fileName) Then Return localAppPath & "_Scripts" & slash & fileName
                If System.IO.File.Exists(localAppPath & ".." & slash & "_Scripts" & slash & fileName) Then Return localAppPath & ".." & slash & "_Scripts" & slash & fileName
                Throw New Exception("The ""ScriptFile"" file was not found for Script " & sID & ".")
            Case SupportFileType.Image
                Return localAppPath & "_Images" & slash & fileName
            Case SupportFileType.Template
                Return localAppPath & "_Templates" & slash & fileName
            Case SupportFileType.DataXML
                Return localAppPath & "_DataXMLs" & slash & fileName
            ' Unlisted type values are treated as templates.
            Case Else
                'should never happen
                Return localAppPath & "_Templates" & slash & fileName
        End Select
    End Function
    ''' <summary>
    ''' A name containing "//" is taken as a full URL and returned unchanged, before any path work.
    ''' </summary>
    Friend Shared Function getRelativeWebPath(ByVal fileName As String, ByVal localAppPath As String, ByVal suppFileType As SupportFileType) As String
        'get the relative web server path for a file based on file type (stylesheet, template, include etc) 
        If fileName.Contains("//") Then Return fileName
        Dim slash As String = rdState.GetSlash
        Dim subFolder As String
        If Not localAppPath.EndsWith(slash) Then localAppPath &= slash
        ' The query string is dropped before the existence checks and does not come back in the
        ' result, so "a.css?v=2" as a StyleSheet gives "_StyleSheets/a.css".
        If fileName.Contains("?") Then fileName = fileName.Split("?"c)(0)

        If IO.File.Exists(localAppPath & "_SupportFiles" & slash & fileName) Then
            subFolder = "_SupportFiles/"
        Else
            Select Case suppFileType
                Case SupportFileType.StyleSheet
                    subFolder = "_StyleSheets/"
                Case SupportFileType.IncHTML
                    subFolder = "_IncHtmls/"
                Case SupportFileType.Script
                    subFolder = "_Scripts/"
                Case SupportFileType.Image
                    subFolder = "_Images/"
                Case SupportFileType.Template
                    subFolder = "_Templates/"
                Case SupportFileType.DataXML
                    subFolder = "_DataXMLs/"
                Case Else
                    subFolder = "_Templates/"
            End Select
        End If
        ' When the file is missing from the chosen folder but sits at the application root, the
        ' bare file name is returned with no folder.
        If Not IO.File.Exists(localAppPath & subFolder & fileName) AndAlso IO.File.Exists(localAppPath & fileName) Then
            'DBC vs FBC vs LBC - no folder
            Return fileName
        End If
        Return subFolder & fileName

    End Function
    Enum SupportFileType
        StyleSheet
        IncHTML
        Script
        Image
        DataXML
        Template
    End Enum
End Class
