' Stand-in for an installed Visual Studio 2008: its automation object (DTE) with the members that
' 003_ZalnolorVSdocmanCmdLine calls late-bound. It opens solutions and projects, selects a project
' in the solution explorer and hands the documentation add-in's commands to the add-in.
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("VisualStudio.DTE.9.0")>
Public Class DTE
    Public ReadOnly Property Version As String = "9.0"
    Public ReadOnly Property Name As String = "Microsoft Visual Studio"
    Public ReadOnly Property Solution As New Solution
    Public ReadOnly Property Windows As New Windows(Me)
    Public ReadOnly Property Addins As New Collection
    Public Property SuppressUI As Boolean
    Public Property UserControl As Boolean = True
    Friend selectedProject As Project
    Private addin As New DocumentationAddin(Me)

    Public Sub New()
        Addins.Add(New AddIn("VSdocman", addin))
    End Sub

    ''' <summary>
    ''' Runs a command given as its name and its arguments, e.g. "Addin.Command /profile ""P"" Base".
    ''' </summary>
    Public Sub ExecuteCommand(ByVal commandText As String)
        Dim parts() As String = commandText.Split(New Char() {" "c}, 2)
        addin.Exec(parts(0), If(parts.Length > 1, parts(1), ""))
    End Sub

    Public Sub Quit()
        Solution.Close()
    End Sub
End Class

''' <summary>
''' The latest installed version, reached by the version-independent ProgID.
''' </summary>
<ComVisible(True), ProgId("VisualStudio.DTE")>
Public Class LatestDTE
    Inherits DTE
End Class

Public Class AddIn
    Public ReadOnly Property Name As String
    Public ReadOnly Property [Object] As Object

    Friend Sub New(ByVal addinName As String, ByVal addinObject As Object)
        Name = addinName
        [Object] = addinObject
    End Sub
End Class

Public Class Windows
    Const solutionExplorerKind As String = "{3AE79031-E1BC-11D0-8F78-00A0C9110057}"
    Private explorer As Window

    Friend Sub New(ByVal dte As DTE)
        explorer = New Window(New SolutionExplorer(dte))
    End Sub

    Public Function Item(ByVal kind As String) As Window
        If kind.ToUpper() <> solutionExplorerKind Then Throw New ArgumentException("No window " & kind)
        Return explorer
    End Function
End Class

Public Class Window
    Public ReadOnly Property [Object] As Object

    Friend Sub New(ByVal windowObject As Object)
        [Object] = windowObject
    End Sub
End Class

Public Class SolutionExplorer
    Private dte As DTE

    Friend Sub New(ByVal owner As DTE)
        dte = owner
    End Sub

    ''' <summary>
    ''' Finds a project by its path in the tree, "SolutionName\ProjectName".
    ''' </summary>
    Public Function GetItem(ByVal itemPath As String) As UIHierarchyItem
        Dim solutionName As String = IO.Path.GetFileNameWithoutExtension(dte.Solution.FullName)
        For Each prj As Project In dte.Solution.Projects
            If itemPath = solutionName & "\" & prj.Name Then Return New UIHierarchyItem(dte, prj)
        Next
        Throw New ArgumentException("No item " & itemPath)
    End Function
End Class

Public Class UIHierarchyItem
    Private dte As DTE
    Private prj As Project

    Friend Sub New(ByVal owner As DTE, ByVal itemProject As Project)
        dte = owner
        prj = itemProject
    End Sub

    Public Sub [Select](ByVal how As Integer)
        dte.selectedProject = prj
    End Sub
End Class
