''' <summary>
''' File system helpers of the dictionary lookup.
''' </summary>
Module FileHelpers

    ''' <summary>
    ''' The file name of a path, without its folder.
    ''' </summary>
    Public Function getFilename(ByVal filePath As String) As String
        Return System.IO.Path.GetFileName(filePath)
    End Function

    Public Function folderExists(ByVal folderPath As String) As Boolean
        Return System.IO.Directory.Exists(folderPath)
    End Function
End Module
