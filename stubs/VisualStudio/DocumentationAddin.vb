' Stand-in for the documentation add-in of Visual Studio. It runs the three commands that
' 003_ZalnolorVSdocmanCmdLine sends and writes to cmdLineLogFile what each compiles: which projects
' of the open solution or selection, with which profile. No documentation is generated.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class DocumentationAddin
    Const commandPrefix As String = "Zalnolor.VSdocman.Connect."
    ' /profile "name" followed by an optional unquoted argument.
    Private Shared argumentsPattern As New Regex("^/profile\s+""([^""]*)""\s*(\S*)\s*$")
    Private dte As DTE
    Public Property cmdLineLogFile As String

    Friend Sub New(ByVal owner As DTE)
        dte = owner
    End Sub

    Friend Sub Exec(ByVal command As String, ByVal arguments As String)
        Dim args As Match = argumentsPattern.Match(arguments)
        If Not command.StartsWith(commandPrefix) OrElse Not args.Success Then
            Throw New ArgumentException("Unknown command: " & command & " " & arguments)
        End If
        Dim profile As String = args.Groups(1).Value
        Dim solutionName As String = Path.GetFileNameWithoutExtension(dte.Solution.FullName)

        Select Case command.Substring(commandPrefix.Length)
            Case "CompileProject"
                If dte.selectedProject Is Nothing Then Throw New InvalidOperationException("No project is selected.")
                log("Compiling project " & dte.selectedProject.Name & " (" & dte.selectedProject.FullName & ") with profile """ & profile & """.")
            Case "CompileSolution"
                log("Compiling solution " & solutionName & " with profile """ & profile & """, each project into its own documentation.")
                logProjects("Compiling")
            Case "CompileSolutionToOne"
                log("Compiling solution " & solutionName & " with profile """ & profile & """ into single documentation, base project " & args.Groups(2).Value & ".")
                logProjects("Adding")
            Case Else
                Throw New ArgumentException("Unknown command: " & command)
        End Select
        log("Done.")
    End Sub

    Private Sub logProjects(ByVal verb As String)
        For Each prj As Project In dte.Solution.Projects
            log(verb & " project " & prj.Name & " (" & prj.FullName & ").")
        Next
    End Sub

    Private Sub log(ByVal text As String)
        ' The caller keeps the file open for reading, so it is shared.
        Using writer As New StreamWriter(New FileStream(cmdLineLogFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
            writer.WriteLine(text)
        End Using
    End Sub
End Class
