Imports System.IO
Imports Xunit

Public Class TextEncoderTests

    ''' <summary>
    ''' Every converted file is expected to start with this UTF-8 byte order mark.
    ''' </summary>
    Private Shared ReadOnly utf8Bom As Byte() = {&HEF, &HBB, &HBF}

    <Fact>
    Sub ConvertsMatchingFilesAndLcidCodePage()
        Dim dir As String = NewTempDir()
        File.WriteAllBytes(Path.Combine(dir, "a.txt"), {&H63, &H61, &H66, &HE9})
        File.WriteAllBytes(Path.Combine(dir, "b.txt"), {&H8A})
        File.WriteAllBytes(Path.Combine(dir, "c.dat"), {&HE8})

        ' The arguments are a wildcard pattern, the source code page (1252) and the target code
        ' page (65001, UTF-8).
        Dim result = Run(AddressOf Zalnolor.TextEncoder.Module1.Main, Path.Combine(dir, "*.txt"), "1252", "65001")

        Assert.Equal(0, result.Code)
        ' Bytes below 0x80 pass through unchanged. The 1252 byte 0xE9 becomes the two UTF-8 bytes
        ' C3 A9.
        Assert.Equal(utf8Bom.Concat({&H63, &H61, &H66, &HC3, &HA9}), File.ReadAllBytes(Path.Combine(dir, "a.txt")))
        Assert.Equal(utf8Bom.Concat({&HC5, &HA0}), File.ReadAllBytes(Path.Combine(dir, "b.txt")))
        ' c.dat does not match *.txt, so it keeps its single byte. The second run below depends on
        ' that.
        Assert.Equal(New Byte() {&HE8}, File.ReadAllBytes(Path.Combine(dir, "c.dat")))

        ' 0x0405 (Czech) has the ANSI code page 1250, where 0xE8 is U+010D.
        result = Run(AddressOf Zalnolor.TextEncoder.Module1.Main, Path.Combine(dir, "c.dat"), "0x0405", "65001")

        ' A hexadecimal locale ID is accepted in place of a code page. A plain file name works as
        ' the pattern.
        Assert.Equal(0, result.Code)
        Assert.Equal(utf8Bom.Concat({&HC4, &H8D}), File.ReadAllBytes(Path.Combine(dir, "c.dat")))
    End Sub

    <Fact>
    Sub ReportsWrongArgumentsAndUnsupportedCodePage()
        ' Two arguments instead of three give -1.
        Dim wrongCount = Run(AddressOf Zalnolor.TextEncoder.Module1.Main, "a.txt", "1252")
        Assert.Equal(-1, wrongCount.Code)
        Assert.Contains("ERROR: Wrong number of arguments!", wrongCount.Output)

        Dim dir As String = NewTempDir()
        Dim file1 As String = Path.Combine(dir, "a.txt")
        File.WriteAllText(file1, "x")
        ' 99999 is no code page known to .NET, so the run stops with -1.
        Dim unsupported = Run(AddressOf Zalnolor.TextEncoder.Module1.Main, file1, "99999", "65001")
        Assert.Equal(-1, unsupported.Code)
        Assert.Contains("ERROR: Codepage 99999 is not supported", unsupported.Output)
    End Sub

End Class
