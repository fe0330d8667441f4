'----------------------------------------------------------------------------------------
' Return values.
Public Enum ReturnCodes As Integer
    OK = 0
    WrongArguments = 1
    FileError = 2
    OtherError = 3
End Enum

''' <summary>
''' Builds the search page in one pass: read and index all pages, then write the list of links and
''' the word index.
''' </summary>
Module Main

    '----------------------------------------------------------------------------------------
    ' Pattern for HTML search file.
    ' {0} = Result HTML items.
    ' {1} = Item count.
    ' {2} = Index in Javascript format.
    Private templatePageSearch As String = _
        "<!DOCTYPE html PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"">" & vbNewLine & _
        "<html>" & vbNewLine & _
        "<head>" & vbNewLine & _
        "    <title>Search index</title>" & vbNewLine & _
        "    <meta content=""text/html; charset=utf-8"" http-equiv=""content-type"">" & vbNewLine & _
        "    <link href=""search_style.css"" type=""text/css"" rel=""stylesheet"" />" & vbNewLine & _
        "    <script src=""search.js"" type=""text/javascript""></script>" & vbNewLine & _
        "</head>" & vbNewLine & _
        "" & vbNewLine & _
        "<body>" & vbNewLine & _
        "<form name=""searchform"" onsubmit=""do_search();return false;"">" & vbNewLine & _
        "<input id=""q"" name=""q""/><button type=""submit"">Search</button>" & vbNewLine & _
        "</form>" & vbNewLine & _
        "" & vbNewLine & _
        "<div id=""some_results"">Results:</div>" & vbNewLine & _
        "<div id=""no_results"">No results found</div>" & vbNewLine & _
        "<div id=""content"">" & vbNewLine & _
        "<ul>" & vbNewLine & _
        "{0}" & vbNewLine & _
        "</ul>" & vbNewLine & _
        "</div>" & vbNewLine & _
        "" & vbNewLine & _
        "<script type=""text/javascript"">" & vbNewLine & _
        "var qterms = [];" & vbNewLine & _
        "var nurls = {1};" & vbNewLine & _
        "var index = {2};" & vbNewLine & _
        "</script>" & vbNewLine & _
        "" & vbNewLine & _
        "</body>" & vbNewLine & _
        "</html>"

    '----------------------------------------------------------------------------------------
    ' Pattern for single item in search HTML file.
    ' {0} = Item index.
    ' {1} = URL.
    ' {2} = Page title.
    Private templateItem As String = "<li id=""s_{0}"" style=""display:none""><a href=""{1}"" target=""vbdocright"">{2}</a></li>"

    Const unicodeWordChars As String = "[\p{Lu}\p{Ll}\p{Lt}\p{Nd}\w]+"
    Private scriptSearcher1 As New System.Text.RegularExpressions.Regex("<( )*script([^>])*>")
    Private scriptSearcher2 As New System.Text.RegularExpressions.Regex("(<( )*(/)( )*script( )*>)")
    Private scriptSearcher3 As New System.Text.RegularExpressions.Regex("(<script>).*?(</script>)", System.Text.RegularExpressions.RegexOptions.Singleline)
    Private tagSearcher As New System.Text.RegularExpressions.Regex("<[^>]*>")
    Private entitySearcher As New System.Text.RegularExpressions.Regex("&(.{2,6});")
    Private wordSearcher As New System.Text.RegularExpressions.Regex(unicodeWordChars)
    ' A word consists of letters, numbers or underscores. Non-english language characters included.

    '----------------------------------------------------------------------------------------
    ' MAIN FUNCTION.
    '
    Public Function Main(ByVal arg() As String) As Integer
        Try
            '--------------------------------
            ' Parse arguments.
            Dim inputDir As String
            Dim filesPattern As String
            Dim destinationFile As String
            If arg.Length <> 3 Then
                Console.WriteLine("ERROR: Wrong number of arguments.")
                showHelp()
                Return ReturnCodes.WrongArguments
            End If

            '--------------------------------
            ' Get files to index and parse them.
            Dim files As ArrayList, htmlText As String, plainText As String
            Try
                inputDir = unquoteArg(arg(0))
                filesPattern = unquoteArg(arg(1))
                destinationFile = unquoteArg(arg(2))
                ' Directory errors such as DirectoryNotFoundException derive from IOException and
                ' return FileError; other failures, e.g. an empty path, return WrongArguments.
                files = getFilesInDirectoryRecursively(inputDir, filesPattern)
            Catch ex1 As System.IO.IOException
                Console.WriteLine("ERROR: " & ex1.ToString)
                Return ReturnCodes.FileError
            Catch ex2 As Exception
                Console.WriteLine("ERROR: " & ex2.ToString)
                showHelp()
                Return ReturnCodes.WrongArguments
            End Try
            Dim index As New Hashtable, pageInfo As String, pageTitles As New ArrayList
            Dim i As Integer
            For i = 0 To files.Count - 1
                ' Read file.
                Try
                    Dim reader As New System.IO.StreamReader(files(i).ToString, System.Text.Encoding.UTF8)
                    htmlText = reader.ReadToEnd
                    reader.Close()
                Catch ex As Exception
                    Console.WriteLine("ERROR: " & ex.ToString)
                    ' An unreadable file is still listed, with an empty title and no words.
                    htmlText = String.Empty
                End Try

                ' Get title.
                pageInfo = getTitle(htmlText)
                ' A title is added for every file, even an unreadable one, so pageTitles(i) stays
                ' aligned with files(i) and with page number i in the index.
                pageTitles.Add(pageInfo)

                ' Extract terms.
                htmlText = htmlText.ToLower
                plainText = getPlainText(htmlText)
                For Each wordText As String In getWords(plainText).Values
                    If index.ContainsKey(wordText) Then
                        ' Each word appears once per page, and pages are visited in order, so the
                        ' list holds ascending, distinct page numbers, e.g. "0, 3, 7".
                        index.Item(wordText) = index.Item(wordText) & ", " & i
                    Else
                        index.Add(wordText, i.ToString)
                    End If
                Next
            Next

            '--------------------------------
            ' Create search HTML page.

            ' Create items.
            Dim sb As New System.Text.StringBuilder
            For i = 0 To files.Count - 1
                Dim url As String = files(i).ToString
                url = getRelativeUrl(url, inputDir)
                url = url.Replace("\", "/")
                ' The id "s_" plus i matches the page number stored in the index.
                sb.Append(String.Format(templateItem, i, url, pageTitles(i)))
                sb.Append(vbNewLine)
            Next

            ' Create index.
            Dim sb2 As New System.Text.StringBuilder
            Dim isFirst As Boolean
            isFirst = True
            sb2.Append("{")
            Dim key As Object
            For Each key In index.Keys
                If isFirst Then
                    isFirst = False
                    pageInfo = String.Empty
                Else
                    pageInfo = ","
                End If
                ' Produces entries such as 'word':[0, 3]; Hashtable key order is not defined, so
                ' the key order of the index can differ between runs.
                pageInfo = pageInfo + "'" + key.ToString + "':[" + index.Item(key).ToString + "]"
                sb2.Append(pageInfo)
            Next
            sb2.Append("}")

            ' Create full HTML page.
            Dim fullPage As String = String.Format(templatePageSearch, sb.ToString, files.Count, sb2.ToString)

            ' Write the page to disk.
            Try
                ' False overwrites an existing output file.
                Dim sw As New System.IO.StreamWriter(destinationFile, False, System.Text.Encoding.UTF8)
                sw.Write(fullPage)
                sw.Close()
            Catch ex As Exception
                Console.WriteLine("ERROR: " & ex.ToString)
                Return ReturnCodes.FileError
            End Try

            Return ReturnCodes.OK
        Catch ex As Exception
            ' Any failure not caught above ends here without details.
            Console.WriteLine("ERROR: Other error.")
            Return ReturnCodes.OtherError
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Remove HTML formatting from a string.
    '  htmlText: HTML source code
    '  return plain text
    '
    Private Function getPlainText(ByVal htmlText As String) As String
        Try
            ' Remove scripts and their contents.
            htmlText = scriptSearcher1.Replace(htmlText, "<script>")
            htmlText = scriptSearcher2.Replace(htmlText, "</script>")
            ' RegexOptions.Singleline lets a match span lines; the lazy ".*?" ends it at the first
            ' "</script>", so text between two scripts stays.
            htmlText = scriptSearcher3.Replace(htmlText, String.Empty)

            ' Remove HTML tags.
            htmlText = tagSearcher.Replace(htmlText, String.Empty)

            ' Remove common HTML entities (some are substituted by close approximations).
            htmlText = htmlText.Replace("&quot;", """")
            htmlText = htmlText.Replace("&amp;", "&")
            htmlText = htmlText.Replace("&lt;", "<")
            htmlText = htmlText.Replace("&gt;", ">")
            htmlText = htmlText.Replace("&lsaquo;", "<")
            htmlText = htmlText.Replace("&rsaquo;", ">")
            htmlText = htmlText.Replace("&trade;", "(tm)")
            htmlText = htmlText.Replace("&frasl;", "/")
            htmlText = htmlText.Replace("&copy;", "(c)")
            htmlText = htmlText.Replace("&reg;", "(r)")
            ' Drops any remaining entity of 2 to 6 characters, e.g. "&nbsp;".
            htmlText = entitySearcher.Replace(htmlText, String.Empty)
        Catch ex As Exception
        ' DO NOTHING, WE DON'T CARE ABOUT ERRORS.
        ' We can live with HTML tags remaining in text in a case that there is a syntax error in HTML.
        End Try
        Return htmlText
    End Function


    '----------------------------------------------------------------------------------------
    ' Extract title from HTML code.
    '  htmlText: HTML source code
    '  return Page title.
    '
    Private Function getTitle(ByVal htmlText As String) As String
        Dim str As String = String.Empty
        Dim startTag As String = "<title>"
        Dim endTag As String = "</title>"
        Dim lower As String = htmlText.ToLower
        Dim pos1, pos2 As Integer
        pos1 = lower.IndexOf(startTag)
        ' If either tag is missing, IndexOf gives -1, the length below becomes negative and
        ' Substring throws, giving an empty title. Example: "<title>Abc</title>" gives pos1 = 7,
        ' pos2 = 10, title "Abc".
        pos2 = lower.IndexOf(endTag)
        pos1 += startTag.Length
        Try
            str = htmlText.Substring(pos1, pos2 - pos1)
        Catch ex As Exception
            ' Do nothing, we don't care about errors.
            ' If there is error, result will be an empty title.
        End Try
        Return str
    End Function

    '----------------------------------------------------------------------------------------
    ' Extracts words from text. Only one occurence of each word is saved!
    '  text: Input text.
    '  return Hashtable with words.
    '
    Private Function getWords(ByVal text As String) As Hashtable
        Try
            Dim words As System.Text.RegularExpressions.MatchCollection = wordSearcher.Matches(text)
            Dim uniqueWords As New Hashtable()
            ' See: http://dotnetperls.com/match
            ' See: http://www.regular-expressions.info/properties.html
            For Each word As System.Text.RegularExpressions.Match In words
                uniqueWords(word.Value) = word.Value
            Next
            Return uniqueWords
        Catch ex As Exception
        End Try
    End Function

    '----------------------------------------------------------------------------------------
    ' Creates relative URL from absolute URL.
    '  url: URL.
    '  baseUrl: Base URL.
    '  return Relative URL.
    '
    ' E.g. if url="c:/Temp/input/page1.htm" and baseUrl="c:/Temp/input/", then result "page1.htm" is returned.
    Private Function getRelativeUrl(ByVal url As String, ByVal baseUrl As String) As String
        Dim result As String = url
        Try
            ' Create relative url if possible.
            If url.StartsWith(baseUrl) Then
                result = url.Substring(baseUrl.Length)
                ' Works whether or not inputDir ends with a separator: base "c:\docs" and
                ' "c:\docs\a\b.htm" give "a\b.htm". StartsWith is case-sensitive; a path that does
                ' not match stays absolute.
                If result.StartsWith("\") Or result.StartsWith("/") Then result = result.Substring(1)
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

    '----------------------------------------------------------------------------------------
    ' Removes leading and trailing quote from a string.
    '  arg: Parameter eventually surrounded by quotes.
    '  return Parameter without quotes.
    '
    ' If a string is not surrounded by quotes, it is not modified.
    ' In case that the string contains quotes inside, only leading and trailing quotes are removed.
    '
    Private Function unquoteArg(ByVal arg As String) As String
        ' A single quote character as argument passes both tests and Substring throws; Main
        ' reports this as WrongArguments.
        If arg.StartsWith("""") AndAlso arg.EndsWith("""") Then
            arg = arg.Substring(1, arg.Length - 2)
        End If
        Return arg
    End Function

    '----------------------------------------------------------------------------------------
    ' Get files in specified directory including all subdirectories.
    Private Function getFilesInDirectoryRecursively(ByVal dir As String, ByVal filePattern As String) As ArrayList
        ' Get files in the root inside.
        Dim result As ArrayList = getFiles(dir, filePattern)

        ' Get subdirectories.
        Dim subDirs() As String = System.IO.Directory.GetDirectories(dir)
        Dim i As Integer
        Dim resultSubDir As ArrayList
        For i = 0 To subDirs.Length - 1
            ' Call recursively the same function.
            resultSubDir = getFilesInDirectoryRecursively(subDirs(i), filePattern)
            result.AddRange(resultSubDir)
        Next

        ' Return result.
        Return result
    End Function

    '----------------------------------------------------------------------------------------
    'dir                Directory to scan for files.
    'filePattern        Wildcard pattern as fxsdoc.xml works. You can separate patterns by ';'.
    'return             The ArrayList of absolute file names (paths included) that match the specified pattern.
    'This does NOT iclude files in all subdirectories.
    Private Function getFiles(ByVal dir As String, ByVal filePattern As String) As ArrayList
        ' IgnoreCase lets "*.HTM" match "page.htm".
        Dim regex As New System.Text.RegularExpressions.Regex(convertWildcardsToRegex(filePattern), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim result As New ArrayList()
        Dim fileName As String
        Dim fileBaseName As String

        ' Scan files.
        For Each fileName In System.IO.Directory.GetFiles(dir)
            ' Separate filename from the path before regex comparison.
            fileBaseName = System.IO.Path.GetFileName(fileName)
            If regex.IsMatch(fileBaseName) Then
                result.Add(fileName)
            End If
        Next

        ' Return.
        Return result
    End Function

    '----------------------------------------------------------------------------------------
    ' Converts wildcard patterns separated by ';' to a regular expression.
    Private Function convertWildcardsToRegex(ByVal wildcardPattern As String) As String
        Dim parts() As String = wildcardPattern.Split(New Char() {";"c})
        Dim i As Integer
        Dim subPart As String
        Dim specialChar As Char
        For i = 0 To parts.Length - 1
            subPart = parts(i)
            ' Escape special chars.
            For Each specialChar In "\.+^$><[]|{}:@#()~".ToCharArray()
                ' Backslash is first in this list so the escapes added for the later characters
                ' are not escaped a second time; "*" and "?" are left out here because they are
                ' converted below.
                subPart = subPart.Replace(specialChar.ToString(), "\" + specialChar.ToString())
            Next specialChar
            ' Convert * to .*, ? to (|.), surround with ().
            subPart = subPart.Replace("*", ".*")
            ' "?" matches zero or one character, so "a?.htm" matches both "a.htm" and "ab.htm".
            subPart = subPart.Replace("?", "(|.)")
            subPart = "(^" + subPart + "$)"
            parts(i) = subPart
        Next
        ' Concatenate parts by (|).
        Return String.Join("|", parts)
    End Function

    '----------------------------------------------------------------------------------------
    ' Shows help on command line.
    '
    Private Sub showHelp()
        Console.WriteLine("Usage:")
        Console.WriteLine(" AlvaLio.exe input_dir files_pattern  output_file")
        Console.WriteLine()
        Console.WriteLine(" Parameters:")
        Console.WriteLine("  input_dir       Absolute path to folder with files that should")
        Console.WriteLine("                  be indexed. All subfolders will be processed as well.")
        Console.WriteLine("                  If the path contains white spaces, surround it with")
        Console.WriteLine("                  double quotes.")
        Console.WriteLine("  files_pattern   File name pattern of files that should")
        Console.WriteLine("                  be indexed. Wildcards * and ? are allowed. You can")
        Console.WriteLine("                  separate multiple patterns by ;. If the")
        Console.WriteLine("                  pattern contains white spaces, surround it with")
        Console.WriteLine("                  double quotes.")
        Console.WriteLine("  output_file     Absolute path to resulting index HTML file.")
        Console.WriteLine("                  If the path contains white spaces, surround it")
        Console.WriteLine("                  with double quotes.")
    End Sub

End Module
