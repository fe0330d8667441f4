Imports System.IO
Imports Xunit

''' <summary>
''' Runs 003 against the Visual Studio stand-in of stubs/VisualStudio, which sits beside this assembly.
''' </summary>
Public Class VSdocmanCmdLineTests

    Private Shared Function MakeSolution() As String
        Dim dir As String = NewTempDir()
        For Each name As String In {"App", "Lib"}
            Directory.CreateDirectory(Path.Combine(dir, name))
            File.WriteAllText(Path.Combine(dir, name, name & ".vbproj"), "<Project/>")
        Next
        Dim sln As String = Path.Combine(dir, "Both.sln")
        File.WriteAllText(sln,
            "Microsoft Visual Studio Solution File, Format Version 10.00" & vbCrLf &
            "Project(""{F184B08F-C81C-45F6-A57F-5ABD9991F28F}"") = ""App"", ""App\App.vbproj"", ""{11111111-1111-1111-1111-111111111111}""" & vbCrLf &
            "EndProject" & vbCrLf &
            "Project(""{F184B08F-C81C-45F6-A57F-5ABD9991F28F}"") = ""Lib"", ""Lib\Lib.vbproj"", ""{22222222-2222-2222-2222-222222222222}""" & vbCrLf &
            "EndProject" & vbCrLf)
        Return sln
    End Function

    Private Shared Function RunCmdLine(ByVal ParamArray args() As String) As (Code As Integer, Output As String)
        Return Run(AddressOf Zalnolor.VSdocmanCmdLine.MainModule.Main, args)
    End Function

    <Fact>
    Sub CompilesProject()
        Dim project As String = Path.Combine(Path.GetDirectoryName(MakeSolution()), "Lib", "Lib.vbproj")

        Dim result = RunCmdLine("/operation", "compileProject", "/profile", "Project docs", project)

        Assert.Equal(0, result.Code)
        Assert.Contains("Compiling project Lib (" & project & ") with profile ""Project docs"".", result.Output)
    End Sub

    <Fact>
    Sub CompilesEachProjectOfSolution()
        Dim sln As String = MakeSolution()

        Dim result = RunCmdLine("/vs", "2008", "/operation", "compileSolution", sln)

        Assert.Equal(0, result.Code)
        Assert.Contains("INFO: /profile was not specified. Using ""default"".", result.Output)
        Assert.Contains("Compiling solution Both with profile ""default"", each project into its own documentation.", result.Output)
        ' The backslash paths from the .sln are expected as full paths with this platform's
        ' separator.
        Assert.Contains("Compiling project App (" & Path.Combine(Path.GetDirectoryName(sln), "App", "App.vbproj") & ").", result.Output)
        Assert.Contains("Compiling project Lib (" & Path.Combine(Path.GetDirectoryName(sln), "Lib", "Lib.vbproj") & ").", result.Output)
    End Sub

    <Fact>
    Sub CompilesSolutionToSingle()
        Dim sln As String = MakeSolution()

        ' compileSolutionToSingle must arrive as the add-in command CompileSolutionToOne, with the
        ' base project App as its argument after the quoted profile.
        Dim result = RunCmdLine("/operation", "compileSolutionToSingle", "/profile", "All", "/baseProject", "App", sln)

        Assert.Equal(0, result.Code)
        Assert.Contains("Compiling solution Both with profile ""All"" into single documentation, base project App.", result.Output)
        ' Single documentation logs each project with "Adding" rather than "Compiling".
        Assert.Contains("Adding project App (", result.Output)
        Assert.Contains("Adding project Lib (", result.Output)
    End Sub

    <Fact>
    Sub ReportsHelpArgumentErrorsAndFailures()
        Dim sln As String = MakeSolution()

        Dim help = RunCmdLine("/?")
        Assert.Equal(0, help.Code)
        Assert.Contains("Usage:", help.Output)

        ' Code 2 covers no arguments, an unknown operation, compileProject without a file, and
        ' compileSolutionToSingle without /baseProject.
        Assert.Equal(2, RunCmdLine().Code)
        Assert.Equal(2, RunCmdLine("/operation", "compile", sln).Code)
        Assert.Equal(2, RunCmdLine("/operation", "compileProject").Code)
        Assert.Equal(2, RunCmdLine("/operation", "compileSolutionToSingle", sln).Code)

        ' Without parsed arguments no argument exists.
        Assert.False(New Zalnolor.VSdocmanCmdLine.CommandLineArguments(New String() {}).argumentExists("/profile"))
        Assert.False(New Zalnolor.VSdocmanCmdLine.CommandLineArguments(Zalnolor.VSdocmanCmdLine.vsVersions.latest,
            Zalnolor.VSdocmanCmdLine.vsdocmanOperations.compileSolution, sln, "", "", "default").argumentExists("/profile"))

        Dim oldVs = RunCmdLine("/vs", "2005", "/operation", "compileSolution", sln)
        Assert.Equal(1, oldVs.Code)
        Assert.Contains("ERROR: The Visual Studio 2005 couldn't be found.", oldVs.Output)

        ' A solution file that does not exist gives code 3.
        Assert.Equal(3, RunCmdLine("/operation", "compileSolution", Path.Combine(Path.GetDirectoryName(sln), "None.sln")).Code)
    End Sub

End Class
