' Stand-in for the Windows scripting runtime's file-system object, which is not on this machine.
' CreateObject("Scripting.FileSystemObject") finds this class by its full name. Only the members
' that osgenerator.vb calls, doing the work with System.IO.

Namespace Global.Scripting

    Public Class FileSystemObject

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return File.Exists(FileSpec)
        End Function

        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(FolderSpec)
        End Function

        ' Fails, as the original does, when the folder is already there or its parent is missing.
        Public Sub CreateFolder(ByVal Path As String)
            If Directory.Exists(Path) OrElse File.Exists(Path) Then
                Throw New IOException(Path & " already exists")
            End If
            If Not Directory.Exists(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Path))) Then
                Throw New DirectoryNotFoundException("parent of " & Path & " not found")
            End If
            Directory.CreateDirectory(Path)
        End Sub

        Public Sub DeleteFolder(ByVal FolderSpec As String)
            Directory.Delete(FolderSpec, True)
        End Sub

        Public Sub CopyFile(ByVal Source As String, ByVal Destination As String, ByVal OverWriteFiles As Boolean)
            File.Copy(Source, Destination, OverWriteFiles)
        End Sub

    End Class

End Namespace
