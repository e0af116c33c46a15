''' <summary>
''' Checks rdSupportFile's path mapping against an application folder made under the temp directory,
''' with a GUID name. The constructor creates an empty _SupportFiles/shared.xsl and an empty
''' root.css, and Dispose deletes the whole tree; xUnit builds a new instance for each test, so
''' every test gets its own folder. The tests expect these results: a file present in _SupportFiles
''' is found there; a missing one maps to its type's folder, such as _Templates or _StyleSheets,
''' with or without a closing separator on the application path; and a missing script raises an
''' error naming the type and the given ID. For web paths, the tests expect a "//" address to stay
''' unchanged, the query to be dropped, slashes to be forward, and a file at the root to map to its
''' bare name.
''' </summary>
Public Class SupportFileTests
    Implements IDisposable

    Private ReadOnly sApp As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
    Private ReadOnly cSlash As Char = Path.DirectorySeparatorChar

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(sApp, "_SupportFiles"))
        File.WriteAllText(Path.Combine(sApp, "_SupportFiles", "shared.xsl"), "")
        File.WriteAllText(Path.Combine(sApp, "root.css"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(sApp, True)
    End Sub

    <Fact>
    Public Sub LocalPathLooksInSupportFilesFirstThenInTheFolderOfTheType()
        Assert.Equal(Path.Combine(sApp, "_SupportFiles", "shared.xsl"), rdSupportFile.getLocalPath("shared.xsl", sApp, rdSupportFile.SupportFileType.Template, cSlash, ""))
        Assert.Equal(Path.Combine(sApp, "_Templates", "orders.xsl"), rdSupportFile.getLocalPath("orders.xsl", sApp, rdSupportFile.SupportFileType.Template, cSlash, ""))
        Assert.Equal(Path.Combine(sApp, "_StyleSheets", "site.css"), rdSupportFile.getLocalPath("site.css", sApp & cSlash, rdSupportFile.SupportFileType.StyleSheet, cSlash, ""))

        Dim ex As Exception = Assert.Throws(Of Exception)(Function() rdSupportFile.getLocalPath("chart.js", sApp, rdSupportFile.SupportFileType.Script, cSlash, "Chart1"))
        Assert.Contains("Script Chart1", ex.Message)
    End Sub

    <Fact>
    Public Sub RelativeWebPathUsesForwardSlashesAndDropsTheQuery()
        Assert.Equal("//cdn/site.css", rdSupportFile.getRelativeWebPath("//cdn/site.css", sApp, rdSupportFile.SupportFileType.StyleSheet))
        Assert.Equal("_SupportFiles/shared.xsl", rdSupportFile.getRelativeWebPath("shared.xsl?v=2", sApp, rdSupportFile.SupportFileType.Template))
        Assert.Equal("_StyleSheets/site.css", rdSupportFile.getRelativeWebPath("site.css", sApp, rdSupportFile.SupportFileType.StyleSheet))
        Assert.Equal("root.css", rdSupportFile.getRelativeWebPath("root.css", sApp, rdSupportFile.SupportFileType.StyleSheet))
    End Sub
End Class
