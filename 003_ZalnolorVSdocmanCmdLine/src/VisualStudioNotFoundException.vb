''' <summary>
''' Reports that the requested Visual Studio could not be created; Message reads, e.g., "The Visual
''' Studio 2008 couldn't be found."
''' </summary>
Public Class VisualStudioNotFoundException
    Inherits ApplicationException
    Private version As String

    Public Sub New(ByVal vsVersion As String)
        version = vsVersion
    End Sub

    Overloads Overrides ReadOnly Property Message() As String
        Get
            Return "The " & version & " couldn't be found."
        End Get
    End Property
End Class
