' Stand-in for Visual Studio's solution and its projects: reads a .sln file's project lines, or adds
' one project file, as far as 003_ZalnolorVSdocmanCmdLine uses them.
Imports System.IO
Imports System.Text.RegularExpressions

Public Class Solution
    ' Project("{type}") = "Name", "relative\path", "{guid}"
    Private Shared projectLine As New Regex("^Project\(""[^""]*""\)\s*=\s*""([^""]*)""\s*,\s*""([^""]*)""")
    Public ReadOnly Property Projects As New List(Of Project)
    Public Property FullName As String = ""
    Public Property IsOpen As Boolean

    ''' <summary>
    ''' Only the name and path on each Project line of the .sln are read, and no project file is
    ''' loaded, unlike Visual Studio, which opens every project.
    ''' </summary>
    Public Sub Open(ByVal fileName As String)
        Close()
        Dim slnFile As String = Path.GetFullPath(fileName)
        Dim dir As String = Path.GetDirectoryName(slnFile)
        For Each line As String In File.ReadAllLines(fileName)
            Dim m As Match = projectLine.Match(line)
            If m.Success Then
                Projects.Add(New Project(m.Groups(1).Value, Path.GetFullPath(Path.Combine(dir, m.Groups(2).Value.Replace("\"c, Path.DirectorySeparatorChar)))))
            End If
        Next
        FullName = slnFile
        IsOpen = True
    End Sub

    Public Function AddFromFile(ByVal fileName As String) As Project
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("Cannot find the project file.", fileName)
        Dim prj As New Project(Path.GetFileNameWithoutExtension(fileName), Path.GetFullPath(fileName))
        Projects.Add(prj)
        IsOpen = True
        Return prj
    End Function

    Friend Sub Close()
        Projects.Clear()
        FullName = ""
        IsOpen = False
    End Sub
End Class

Public Class Project
    Public ReadOnly Property Name As String
    Public ReadOnly Property FullName As String

    Friend Sub New(ByVal projectName As String, ByVal projectFile As String)
        Name = projectName
        FullName = projectFile
    End Sub
End Class
