''' <summary>
''' Parses the program's arguments into a version, an operation, a project or solution path, a base
''' project name and a profile name. They default to the latest version, an unspecified operation
''' and the profile "default". The array constructor reads each option from a copy of the arguments
''' through getArgValue, which prefixes every token it consumes with " * ". After all options are
''' read, the last token is taken as the path only if it is still unmarked. argumentExists repeats
''' that search on a fresh copy of the original arguments.
''' </summary>
Enum vsVersions
    vs2002
    vs2003
    vs2005
    vs2008
    latest
End Enum

Enum vsdocmanOperations
    compileProject
    compileSolution
    compileSolutionToSingle
    unspecified
End Enum


Class CommandLineArguments
    ''' <summary>
    ''' Kept unmarked so argumentExists can search it again. It stays empty when the value
    ''' constructor is used or no arguments were given, and then argumentExists returns False.
    ''' </summary>
    Private original_args() As String = {}
    Private m_noArguments As Boolean = True
    Private m_help As Boolean = False
    Private m_vsVersion As vsVersions = vsVersions.latest
    Private m_operation As vsdocmanOperations = vsdocmanOperations.unspecified
    Private m_solutionPath As String = ""
    Private m_projectPath As String = ""
    Private m_baseProjectName As String = ""
    Private m_profileName As String = "default"

#Region " Properties "

    Friend ReadOnly Property noArguments() As Boolean
        Get
            Return m_noArguments
        End Get
    End Property

    Friend ReadOnly Property help() As Boolean
        Get
            Return m_help
        End Get
    End Property

    Friend ReadOnly Property vsVersion() As vsVersions
        Get
            Return m_vsVersion
        End Get
    End Property

    Friend ReadOnly Property operation() As vsdocmanOperations
        Get
            Return m_operation
        End Get
    End Property

    Friend ReadOnly Property solutionPath() As String
        Get
            Return m_solutionPath
        End Get
    End Property

    Friend ReadOnly Property projectPath() As String
        Get
            Return m_projectPath
        End Get
    End Property

    Friend ReadOnly Property baseProjectName() As String
        Get
            Return m_baseProjectName
        End Get
    End Property

    Friend ReadOnly Property profileName() As String
        Get
            Return m_profileName
        End Get
    End Property

#End Region

#Region "Initialization"

    ''' <summary>
    ''' Sets every value directly and leaves help False.
    ''' </summary>
    Public Sub New(ByVal vsVersion As vsVersions, ByVal operation As vsdocmanOperations, ByVal solPath As String, ByVal projPath As String, ByVal baseProjName As String, ByVal profile As String)
        m_vsVersion = vsVersion
        m_operation = operation
        m_solutionPath = solPath
        m_projectPath = projPath
        m_baseProjectName = baseProjName
        m_profileName = profile
        m_noArguments = False
    End Sub

    Public Sub New(ByVal args() As String)
        If args.Length = 0 Then
            Me.m_noArguments = True
            Exit Sub
        End If

        Me.m_noArguments = False
        original_args = args

        ' Working copy that getArgValue marks in place, while original_args keeps the unmarked
        ' tokens.
        Dim myArgs() As String = args.Clone
        Dim profile As String
        Dim solPath As String
        Dim projPath As String
        Dim operation As String

        ' Load /vs argument
        Select Case Me.getArgValue(myArgs, "/vs", True)
            ' A missing or unrecognised /vs value matches no case and leaves latest.
            Case "2002"
                m_vsVersion = vsVersions.vs2002
            Case "2003"
                m_vsVersion = vsVersions.vs2003
            Case "2005"
                m_vsVersion = vsVersions.vs2005
            Case "2008"
                m_vsVersion = vsVersions.vs2008
        End Select

        ' Load /operation argument
        operation = getArgValue(myArgs, "/operation", True)
        If (operation = "compileProject") Then
            m_operation = vsdocmanOperations.compileProject
        ElseIf (operation = "compileSolution") Then
            m_operation = vsdocmanOperations.compileSolution
        ElseIf (operation = "compileSolutionToSingle") Then
            m_operation = vsdocmanOperations.compileSolutionToSingle
        End If

        ' Load /profile argument
        profile = getArgValue(myArgs, "/profile", True)
        If profile.Length > 0 Then
            m_profileName = profile
        End If

        ' Load /baseProject argument
        m_baseProjectName = getArgValue(myArgs, "/baseProject", True)

        ' /? takes no value, so getArgValue returns "yes" when it is present and "" otherwise.
        m_help = getArgValue(myArgs, "/?", False).Length > 0

        ' Runs only after every option and its value are marked, so the last token is the path
        ' only if nothing consumed it. Example: in "/operation compileProject C:\p\a.vbproj /?"
        ' the trailing /? is marked, so the path stays empty and Main reports it missing.
        Select Case Me.operation

            Case vsdocmanOperations.compileProject
                If myArgs.Length > 0 Then
                    projPath = myArgs(myArgs.Length - 1)
                    If projPath.StartsWith(" * ") = False Then
                        m_projectPath = projPath
                    End If
                End If

            Case vsdocmanOperations.compileSolution, vsdocmanOperations.compileSolutionToSingle
                If myArgs.Length > 0 Then
                    solPath = myArgs(myArgs.Length - 1)
                    If solPath.StartsWith(" * ") = False Then
                        m_solutionPath = solPath
                    End If
                End If
        End Select
    End Sub

#End Region

    ' Goes through the args and marks the selected argument as consumed by inserting " * " in front of arg name
    Private Function getArgValue(ByVal args() As String, ByVal argName As String, ByVal requiresValue As Boolean) As String
        Dim idx As Integer
        Dim argValue As String = ""

        ' Names match case-insensitively, and only the first match is consumed and returned, so a
        ' repeated option stays unmarked.
        argName = argName.ToLower

        For idx = 0 To args.Length - 1
            If args(idx).ToLower = argName Then
                ' The marks reach the caller's array, since only the array reference is passed by
                ' value.
                args(idx) = " * " & args(idx)
                If requiresValue Then
                    ' A name in the last position is marked but yields "", the same as an absent
                    ' option.
                    If idx < args.Length - 1 Then
                        argValue = args(idx + 1)
                        args(idx + 1) = " * " & args(idx + 1)
                    End If
                Else
                    argValue = "yes"
                End If

                Return argValue
            End If
        Next

        Return argValue
    End Function

    Friend Function argumentExists(ByVal argName As String) As Boolean
        ' Cloning keeps original_args unmarked, so the same name can be checked any number of
        ' times.
        Dim myArgs() As String = original_args.Clone
        Return getArgValue(myArgs, argName, False).Length > 0
    End Function


End Class
