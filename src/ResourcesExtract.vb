Imports System.IO

'writes a resource embedded in the installer to a file
Public Class ResourcesExtract

    ''' <summary>
    ''' Looks the resource up by its full manifest name in this class's assembly.
    ''' </summary>
    Public Shared Sub SaveToDisk(ByVal resourceName As String, ByVal fileName As String)
        ' A name that matches no resource yields Nothing rather than an exception, which is why
        ' the next check exists.
        Using resource As Stream = GetType(ResourcesExtract).Assembly.GetManifestResourceStream(resourceName)
            If resource Is Nothing Then
                Throw New FileNotFoundException("The installer holds no resource " & resourceName, resourceName)
            End If
            ' FileMode.Create truncates any file already at that path.
            Using output As New FileStream(fileName, FileMode.Create)
                resource.CopyTo(output)
            End Using
        End Using
    End Sub

End Class
