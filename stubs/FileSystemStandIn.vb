' Stand-in for one failing member of Mono's Visual Basic runtime: there,
' My.Computer.FileSystem.DeleteFile(file, showUI, recycle) deletes a directory
' of that name instead of the file, so the service could never remove time.ezi.
' My.Computer.FileSystem in the service hands the calls it makes to
' Microsoft.VisualBasic.FileIO.FileSystem, which does them right.
Namespace My

    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property FileSystem As FileSystemStandIn
            Get
                Return New FileSystemStandIn()
            End Get
        End Property
    End Class

    Friend Class FileSystemStandIn
        Public Function FileExists(ByVal file As String) As Boolean
            Return FileIO.FileSystem.FileExists(file)
        End Function

        Public Function DirectoryExists(ByVal directory As String) As Boolean
            Return FileIO.FileSystem.DirectoryExists(directory)
        End Function

        Public Function ReadAllText(ByVal file As String) As String
            Return FileIO.FileSystem.ReadAllText(file)
        End Function

        Public Sub WriteAllText(ByVal file As String, ByVal text As String, ByVal append As Boolean)
            FileIO.FileSystem.WriteAllText(file, text, append)
        End Sub

        Public Sub CreateDirectory(ByVal directory As String)
            FileIO.FileSystem.CreateDirectory(directory)
        End Sub

        Public Sub DeleteFile(ByVal file As String, ByVal showUI As FileIO.UIOption, ByVal recycle As FileIO.RecycleOption)
            FileIO.FileSystem.DeleteFile(file, showUI, recycle)
        End Sub
    End Class
End Namespace
