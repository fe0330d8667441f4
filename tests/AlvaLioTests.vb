Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Zalnolor.AlvaLio

Public Class AlvaLioTests

    <Fact>
    Sub BuildsSearchPageFromFolderOfPages()
        Dim dir As String = NewTempDir()
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        File.WriteAllText(Path.Combine(dir, "a.htm"),
            "<html><head><title>Alpha Page</title></head>" & vbNewLine &
            "<body>" & vbNewLine & "<p>Fish &amp; Chips shared</p>" & vbNewLine &
            "<script type=""text/javascript"">var hidden = 1;</script>" & vbNewLine & "</body></html>")
        File.WriteAllText(Path.Combine(dir, "sub", "b.html"),
            "<html><head><title>Beta</title></head>" & vbNewLine & "<body>" & vbNewLine & "Shared beta</body></html>")
        File.WriteAllText(Path.Combine(dir, "c.txt"), "shared skipped")
        Dim outFile As String = Path.Combine(dir, "search.html")

        ' The second argument lists two patterns separated by a semicolon, so c.txt matches
        ' neither of them and must stay out of the page.
        Dim result = Run(AddressOf Zalnolor.AlvaLio.Main.Main, dir, "*.htm;*.html", outFile)

        Assert.Equal(CInt(ReturnCodes.OK), result.Code)
        Dim page As String = File.ReadAllText(outFile)
        ' Exactly two entries are expected: a.htm and sub/b.html. This shows that files in
        ' subfolders are searched as well.
        Assert.Equal(2, Regex.Matches(page, "<li ").Count)
        ' Entries are numbered s_0, s_1 in the order pages are indexed. Each link is relative to
        ' the searched folder, uses forward slashes and shows the page title.
        Assert.Contains("<li id=""s_0"" style=""display:none""><a href=""a.htm"" target=""vbdocright"">Alpha Page</a></li>", page)
        Assert.Contains("<li id=""s_1"" style=""display:none""><a href=""sub/b.html"" target=""vbdocright"">Beta</a></li>", page)
        Assert.Contains("var nurls = 2;", page)
        ' Each word maps to the indexes of the pages containing it. "shared" in a.htm and "Shared"
        ' in b.html both give [0, 1]. Title words count, and &amp; splits "Fish" from "Chips".
        For Each entry As String In {"'shared':[0, 1]", "'fish':[0]", "'chips':[0]", "'alpha':[0]", "'beta':[1]"}
            Assert.Contains(entry, page)
        Next
        ' Text inside a script element must not be indexed.
        Assert.DoesNotContain("'hidden'", page)
        Assert.DoesNotContain("'skipped'", page)
    End Sub

    <Fact>
    Sub ReportsArgumentAndFileErrors()
        Dim dir As String = NewTempDir()

        ' Two arguments instead of three must fail before any file is touched.
        Dim wrongCount = Run(AddressOf Zalnolor.AlvaLio.Main.Main, dir, "*.htm")
        Assert.Equal(CInt(ReturnCodes.WrongArguments), wrongCount.Code)
        Assert.Contains("Usage:", wrongCount.Output)

        Dim missingDir = Run(AddressOf Zalnolor.AlvaLio.Main.Main, Path.Combine(dir, "none"), "*.htm", Path.Combine(dir, "out.html"))
        Assert.Equal(CInt(ReturnCodes.FileError), missingDir.Code)

        ' A missing output folder is reported as a file error, just as a missing input folder is.
        Dim missingOutDir = Run(AddressOf Zalnolor.AlvaLio.Main.Main, dir, "*.htm", Path.Combine(dir, "none", "out.html"))
        Assert.Equal(CInt(ReturnCodes.FileError), missingOutDir.Code)
    End Sub

End Class
