' Runs a VSdocman documentation build from the command line by automating a hidden Visual Studio
' instance. Main validates the parsed arguments, creates the automation object for the requested
' version and installs the COM message filter. It then finds the VSdocman add-in, points its log
' at a LogWriter temp file, opens the project or solution, waits for it to load and executes the
' add-in's compile command. The log is echoed until the command returns, then Visual Studio is
' closed and the filter removed. The process exit code reports parameter errors, a missing Visual
' Studio or any other failure.
Imports System
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Reflection
Imports System.IO
Imports Microsoft.Win32

Module MainModule

    ''' <summary>
    ''' Process exit codes: incorrectParameters for any validation failure, vsNotFound only from
    ''' VisualStudioNotFoundException, and vsError for every other exception.
    ''' </summary>
    Enum exitCodes
        ok = 0
        vsNotFound = 1
        incorrectParameters = 2
        vsError = 3
    End Enum

    Private DteOutputWindowEvents As Object

    ''' <summary>
    ''' The message filter installed later applies to the calling thread, and COM message filters
    ''' work only in a single-threaded apartment.
    ''' </summary>
    <STAThread()> _
    Function Main(ByVal args() As String) As Integer
        Dim cmdLineArgs As CommandLineArguments
        Dim i As Integer
        Dim DTE2 As Object
        Dim VSdocman As Object
        Dim logWriterObj As LogWriter

        Try
            cmdLineArgs = New CommandLineArguments(args)

            ' Help is checked first, so "/?" succeeds even with no operation or path.
            If cmdLineArgs.help Then
                showHelp()
                Return exitCodes.ok
            End If

            If cmdLineArgs.noArguments Then
                Console.WriteLine("ERROR: No parameters specified")
                Console.WriteLine("")
                showHelp()
                Return exitCodes.incorrectParameters
            End If

            ' Checks run in this order, and the first failure prints its error with the help text.
            If cmdLineArgs.operation = vsdocmanOperations.unspecified Then
                Console.WriteLine("ERROR: Incorrect or no /operation specified")
                Console.WriteLine("")
                showHelp()
                Return exitCodes.incorrectParameters
            End If

            If cmdLineArgs.operation = vsdocmanOperations.compileProject Then
                If cmdLineArgs.projectPath.Length = 0 Then
                    Console.WriteLine("ERROR: No project path specified")
                    Console.WriteLine("")
                    showHelp()
                    Return exitCodes.incorrectParameters
                End If
            Else
                ' Both solution operations need the solution path.
                If cmdLineArgs.solutionPath.Length = 0 Then
                    Console.WriteLine("ERROR: No solution path specified")
                    Console.WriteLine("")
                    showHelp()
                    Return exitCodes.incorrectParameters
                End If
            End If

            If cmdLineArgs.operation = vsdocmanOperations.compileSolutionToSingle Then
                If cmdLineArgs.baseProjectName.Length = 0 Then
                    Console.WriteLine("ERROR: No /baseProject specified")
                    Console.WriteLine("")
                    showHelp()
                    Return exitCodes.incorrectParameters
                End If
            End If

            ' argumentExists is used rather than comparing the name, so an explicit /profile
            ' default prints nothing.
            If Not cmdLineArgs.argumentExists("/profile") Then
                Console.WriteLine("INFO: /profile was not specified. Using """ & cmdLineArgs.profileName & """.")
            End If

            ' Created before the filter is registered. A missing version throws
            ' VisualStudioNotFoundException here and exits with vsNotFound.
            DTE2 = getProperDTE(cmdLineArgs.vsVersion)

            MessageFilter.Register()

            ' The pretty name comes from the running instance's Version, e.g. a version starting
            ' "9.0" shows as Visual Studio 2008.
            If (cmdLineArgs.vsVersion = vsVersions.latest) Then
                Console.Write("INFO: /vs was not specified. Using the latest installed ")
                Console.Write("version which is " & getPrettyVsName(DTE2.Version))
                Console.WriteLine(" (" & DTE2.Name & " " & DTE2.Version & ").")
            End If

            logWriterObj = New LogWriter

            ' Addins is indexed from 1, and the last add-in whose name contains VSdocman wins. If
            ' none does, VSdocman stays Nothing, the late-bound assignment below throws and Main
            ' returns vsError before logging starts.
            For i = 1 To DTE2.Addins.count
                If (DTE2.addins.item(i).Name.indexOf("VSdocman") >= 0) Then
                    VSdocman = DTE2.addins.item(i).Object
                End If
            Next

            ' Tell the VSdocman to send all logs to our file
            VSdocman.cmdLineLogFile = logWriterObj.tmpLogFile
            ' Started only after the add-in knows the file, and each tick echoes whatever text it
            ' has added.
            logWriterObj.startLogging()

            DTE2.SuppressUI = True

            ' Perform the compilation
            Select Case cmdLineArgs.operation
                ' The project is added to the instance's solution, and waitUntilLoaded must return
                ' before activateProject can find it among the solution's projects.
                Case vsdocmanOperations.compileProject
                    DTE2.Solution.AddFromFile(cmdLineArgs.projectPath)
                    waitUntilLoaded(DTE2)
                    activateProject(cmdLineArgs.projectPath, DTE2)
                    DTE2.ExecuteCommand("Zalnolor.VSdocman.Connect.CompileProject /profile """ & cmdLineArgs.profileName & """")

                Case vsdocmanOperations.compileSolution
                    DTE2.Solution.Open(cmdLineArgs.solutionPath)
                    waitUntilLoaded(DTE2)
                    DTE2.ExecuteCommand("Zalnolor.VSdocman.Connect.CompileSolution /profile """ & cmdLineArgs.profileName & """")

                Case vsdocmanOperations.compileSolutionToSingle
                    DTE2.Solution.Open(cmdLineArgs.solutionPath)
                    waitUntilLoaded(DTE2)
                    ' The base project name is appended after the quoted profile without quotes of
                    ' its own.
                    DTE2.ExecuteCommand("Zalnolor.VSdocman.Connect.CompileSolutionToOne /profile """ & cmdLineArgs.profileName & """ " & cmdLineArgs.baseProjectName)

            End Select

            ' Stopped before Quit so the final read catches the last log text. Falling off the end
            ' of Main afterwards returns 0, which is ok.
            logWriterObj.stopLogging()

            DTE2.UserControl = False
            DTE2.Quit()
            ' Revoked only after Quit, so calls made while the instance shuts down still pass
            ' through the filter.
            MessageFilter.Revoke()
        Catch ex As VisualStudioNotFoundException
            Console.WriteLine("ERROR: " & ex.Message)
            Return exitCodes.vsNotFound
        Catch ex As Exception
            ' Cleanup is best effort. DTE2 may be Nothing or the process may be gone, and errors
            ' are swallowed so that vsError is still returned. The log is echoed and its temp file
            ' deleted first.
            If logWriterObj IsNot Nothing Then logWriterObj.stopLogging()
            ' ToString includes the exception type and stack trace, not only the message.
            Console.WriteLine("ERROR: " & ex.ToString)
            Try
                DTE2.UserControl = False
                DTE2.Quit()
                MessageFilter.Revoke()
            Catch ex2 As Exception
            End Try
            Return exitCodes.vsError
        End Try

    End Function


    ' Waits until the solution is open and its projects are available
    Private Sub waitUntilLoaded(ByVal objDte As Object)
        ' Starting at -1 means the solution only counts as loaded after Projects.Count has been
        ' read at least once.
        Dim solutionProjCount As Integer = -1
        Dim solutionOpen As Boolean = False
        Dim counter As Integer = 0
        Dim ready As Boolean = False

        Do
            ' Reads fail while the instance is busy. A failure keeps the previous value and the
            ' loop polls again.
            Try
                solutionProjCount = objDte.Solution.Projects.Count
            Catch ex As Exception
            End Try

            Try
                solutionOpen = objDte.Solution.IsOpen
            Catch ex As Exception
            End Try

            Thread.Sleep(100)
            counter = counter + 100

            ' Polls every 100 ms and gives up silently after 600000 ms, ten minutes or 6000
            ' rounds, returning as if loaded.
            ready = ((counter >= 600000) Or ((solutionProjCount >= 0) And solutionOpen))

        Loop While ready = False
    End Sub


    Private Sub activateProject(ByVal projFile As String, ByVal objDte As Object)
        Dim project As System.Object
        Dim prjName As String
        Dim solutionExplorer As Object
        Dim prjItem As Object

        Try
            ' Finds the project whose FullName equals the file path, ignoring case.
            For Each project In objDte.Solution.Projects
                If (project.FullName.ToLower = projFile.ToLower) Then
                    Exit For
                End If
            Next

            ' Builds the hierarchy path as solution name, backslash, project name. For example, a
            ' solution C:\w\Docs.sln and project Lib give "Docs\Lib".
            prjName = Path.GetFileNameWithoutExtension(objDte.Solution.FullName) & "\" & project.Name
            ' The window looked up by this key supplies, through its Object, the GetItem used to
            ' reach the project by that path.
            solutionExplorer = objDte.Windows.Item("{3AE79031-E1BC-11D0-8F78-00A0C9110057}").Object
            prjItem = solutionExplorer.GetItem(prjName)
            prjItem.Select(1)

        Catch ex As Exception
            ' Without the selection the command would compile no or another project.
            Throw
        End Try
    End Sub

    ' Returns a prety VS version name, e.g. "Visual Studio 2005"
    Private Function getPrettyVsName(ByVal version As String) As String
        ' Select Case True returns the first matching prefix. Any other version returns Nothing,
        ' which prints as empty text in Main.
        Select Case True
            Case version.StartsWith("7.0")
                Return "Visual Studio .NET 2002"
            Case version.StartsWith("7.1")
                Return "Visual Studio .NET 2003"
            Case version.StartsWith("8.0")
                Return "Visual Studio 2005"
            Case version.StartsWith("9.0")
                Return "Visual Studio 2008"
        End Select
    End Function


    Private Sub showHelp()
        ' Uses the file name the program was started as, and pads continuation lines with as many
        ' spaces so they line up under the first. For example, "cmd.exe" gives seven spaces.
        Dim exe As String = Environment.GetCommandLineArgs()(0)
        Dim spaces As String
        exe = Path.GetFileName(exe)
        spaces = New String(" "c, exe.Length)

        Console.WriteLine("VSdocman command line compiler - without any GUI")
        Console.WriteLine("")
        Console.WriteLine("Usage:")
        Console.WriteLine(exe & " [/?] [/vs 2002 | 2003 | 2005 | 2008] [/operation  compileProject |")
        Console.WriteLine(spaces & " compileSolution | compileSolutionToSingle]")
        Console.WriteLine(spaces & " [/profile ""PROFILE_NAME""]")
        Console.WriteLine(spaces & " [/baseProject PROJECT_NAME] ""PROJECT_OR_SOLUTION""")
        Console.WriteLine("")
        Console.WriteLine("  PROJECT_OR_SOLUTION  The full path to the project file (.csproj,")
        Console.WriteLine("                       .vbproj, ...) if the operation is compileProject.")
        Console.WriteLine("                       Otherwise it is full path to the solution file (.sln).")
        Console.WriteLine("  /vs                  Version of Visual Studio which was used for editing")
        Console.WriteLine("                       specified project or solution. This version of VS must")
        Console.WriteLine("                       be installed. If this parameter is omitted, the latest")
        Console.WriteLine("                       installed version of VS will be used.")
        Console.WriteLine("  /operation           Operation to perform. There are three choices:")
        Console.WriteLine("                        compileProject - compiles single project")
        Console.WriteLine("                        compileSolution - compiles each project in solution")
        Console.WriteLine("                                          into separate documentation.")
        Console.WriteLine("                        compileSolutionToSingle - compiles whole solution")
        Console.WriteLine("                                          into single documentation.")
        Console.WriteLine("  /profile             Profile name used. If the operation is compileProject,")
        Console.WriteLine("                       it must be project profile name. Otherwise it is")
        Console.WriteLine("                       solution profile name. The name must be enclosed in")
        Console.WriteLine("                       double quotes. If this parameter is omitted, ""default""")
        Console.WriteLine("                       profile will be used.")
        Console.WriteLine("  /baseProject         Base project for compileSolutionToSingle operation. It")
        Console.WriteLine("                       is pure name of the base project, without extension")
        Console.WriteLine("                       (e.g. .vbproj) and without absolute path.")
        Console.WriteLine("  /?                   Show this help.")
    End Sub


    Private Function getProperDTE(ByVal vsVersion As vsVersions) As Object
        Dim progID As String
        Dim vsName As String

        ' Each known version maps to its versioned ProgID. latest uses the version-independent
        ' ProgID, so COM picks whichever version it is registered to.
        Select Case vsVersion
            Case vsVersions.vs2002
                progID = "VisualStudio.DTE.7"
                vsName = "Visual Studio .NET 2002"
            Case vsVersions.vs2003
                progID = "VisualStudio.DTE.7.1"
                vsName = "Visual Studio .NET 2003"
            Case vsVersions.vs2005
                progID = "VisualStudio.DTE.8.0"
                vsName = "Visual Studio 2005"
            Case vsVersions.vs2008
                progID = "VisualStudio.DTE.9.0"
                vsName = "Visual Studio 2008"
            Case Else
                progID = "VisualStudio.DTE"
                vsName = "Visual Studio"
        End Select

        Try
            ' CreateObject throws for an unregistered ProgID; that becomes
            ' VisualStudioNotFoundException.
            getProperDTE = CreateObject(progID)
        Catch ex As Exception
            Throw New VisualStudioNotFoundException(vsName)
        End Try

        ' A creation that returns Nothing is reported the same way as one that throws.
        If getProperDTE Is Nothing Then
            Throw New VisualStudioNotFoundException(vsName)
        End If
    End Function

End Module
