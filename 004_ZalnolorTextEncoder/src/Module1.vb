' Converts text files in place from one code page to another, taking a file name or wildcard
' pattern and two encodings from the command line. Main resolves the pattern against the current
' directory and hands each matching file to processFile. processFile turns hex LCIDs into their
' ANSI code pages, builds both encodings, then reads the file and rewrites it. Both functions
' return 0 or -1, and Main stops at the first failure.
Imports System.IO
Imports System.Text
Imports System.Globalization

Module Module1

    Const RETURN_OK = 0
    Const RETURN_ERROR = -1

    Function Main(ByVal args() As String) As Integer
        Try
            If args.Length <> 3 Then
                Console.WriteLine("ERROR: Wrong number of arguments!")
                Console.WriteLine("Usage: TextEncoder.exe filename input_codepage_or_LCID output_codepage_or_LCID")
                Console.WriteLine("Use decimal syntax if supplying codepage and hexa format for LCID.")
                Console.WriteLine("Wildcards * and ? in the filename are allowed.")
                Console.WriteLine("Example: TextEncoder.exe ""c:\a.txt"" 65001 0x0409")
                Return RETURN_ERROR
            End If

            Dim filename, inputCodepage, outputCodepage, dirName, fname As String

            filename = args(0)
            inputCodepage = args(1)
            outputCodepage = args(2)

            If filename.StartsWith("""") Then filename = filename.Substring(1)
            If filename.EndsWith("""") Then filename = filename.Substring(0, filename.Length - 1)
            filename.Replace("/", "\")
            ' An absolute path given on the command line comes through this unchanged, because
            ' Combine returns its second argument when that argument is rooted.
            filename = IO.Path.Combine(IO.Directory.GetCurrentDirectory, filename)

            dirName = Path.GetDirectoryName(filename)
            fname = Path.GetFileName(filename)

            ' GetFiles returns full paths, so the Combine on the next line yields each path as is.
            For Each fname In Directory.GetFiles(dirName, fname)
                ' Files handled before a failing one stay converted.
                If processFile(Path.Combine(dirName, fname), inputCodepage, outputCodepage) = RETURN_ERROR Then
                    Return RETURN_ERROR
                End If
            Next
            Return RETURN_OK
        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.Message)
            Return RETURN_ERROR
        End Try
    End Function

    Private Function processFile(ByVal filename As String, ByVal cp1 As String, ByVal cp2 As String) As Integer

        'check if the file exists
        If Not File.Exists(filename) Then
            Console.WriteLine("ERROR: Cannot open file " & filename)
            Return RETURN_ERROR
        End If

        Dim enc1, enc2 As Encoding

        'if LCIDs supplied, convert them to codepages
        Try
            ' A "0x" prefix marks an LCID, e.g. "0x0409" parses to 1033, whose ANSI code page 1252
            ' then replaces the argument.
            If cp1.StartsWith("0x") Then
                Dim LCID = Integer.Parse(cp1.Substring(2), NumberStyles.HexNumber)
                cp1 = (New CultureInfo(LCID)).TextInfo.ANSICodePage.ToString()
            End If
            If cp2.StartsWith("0x") Then
                Dim LCID = Integer.Parse(cp2.Substring(2), NumberStyles.HexNumber)
                cp2 = (New CultureInfo(LCID)).TextInfo.ANSICodePage.ToString()
            End If
        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.Message)
            Return RETURN_ERROR
        End Try

        'test if encodings are supported
        Try
            ' CInt throws on text that is not numeric, so such input is reported as an unsupported
            ' codepage too.
            enc1 = Encoding.GetEncoding(CInt(cp1))
        Catch ex As Exception
            Console.WriteLine("ERROR: Codepage " & cp1 & " is not supported")
            Return RETURN_ERROR
        End Try
        Try
            enc2 = Encoding.GetEncoding(CInt(cp2))
        Catch ex As Exception
            Console.WriteLine("ERROR: Codepage " & cp2 & " is not supported")
            Return RETURN_ERROR
        End Try

        'process file
        Try
            ' The whole text is read and the reader closed before the writer opens the same path,
            ' because opening it with append False truncates the file.
            Dim input = New StreamReader(filename, enc1)
            Dim text = input.ReadToEnd()
            input.Close()

            Dim output = New StreamWriter(filename, False, enc2)
            output.Write(text)
            output.Close()

        Catch ex As Exception
            Console.WriteLine("ERROR: " & ex.Message)
            Return RETURN_ERROR
        End Try

        Return RETURN_OK
    End Function

End Module
