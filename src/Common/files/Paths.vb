Imports System.IO

Namespace Common.files

''' <summary>
''' Useful functions that work with Files, Paths and Directories.
''' </summary>
Public NotInheritable Class Paths

  ''' <summary>
  ''' Only shared members exist, so the class cannot be instantiated.
  ''' </summary>
  Private Sub New()
  End Sub

#Region "Shared Methods"

  ''' <summary>
  ''' Copies the given file to the given folder using the same filename.
  ''' The output folder is created if it does not exist.
  ''' </summary>
  ''' <param name="filePath">The path of the file to copy.</param>
  ''' <param name="outputFolder">Path to where the file should be copied to.</param>
  ''' <param name="overwriteExisting">If true the output file will be overwritten if 
  ''' it already exists.</param>
  ''' <returns>True if file is successfully copied.</returns>
  Public Shared Function CopyFile(ByVal filePath As String, _
    ByVal outputFolder As String, _
    ByVal overwriteExisting As Boolean) As Boolean

    ' Missing input gives False rather than an exception.
    If String.IsNullOrEmpty(filePath) OrElse String.IsNullOrEmpty(outputFolder) Then
      Return False
    End If
    If Not File.Exists(filePath) Then Return False

    ' Create the output directory
    Dim outputFolderNotExist As Boolean = Not Directory.Exists(outputFolder)
    ' The folder is created even if the copy below fails or is skipped.
    If outputFolderNotExist Then Directory.CreateDirectory(outputFolder)

    ' Copy the file
    Dim outputFilePath As String = CombinePathTokens(outputFolder, Path.GetFileName(filePath))
    ' The comparison ignores case because Windows paths do. Copying a file onto itself would
    ' throw, so this counts as success.
    If String.Compare(filePath, outputFilePath, True) = 0 Then Return True   ' No point copying file to the same folder     

    Try
      Dim outputFile_Exists As Boolean = File.Exists(outputFilePath)

      ' A read-only target would otherwise make the overwrite fail. The attributes are cleared
      ' even when overwriteExisting is False and the copy then fails.
      If outputFile_Exists Then File.SetAttributes(outputFilePath, FileAttributes.Normal)  ' Ensure the file is NOT read only

      File.Copy(filePath, outputFilePath, overwriteExisting)

    Catch ex As Exception
      ' Any failure, including an existing target with overwriteExisting False, is reported only
      ' as False.
      Return False
    End Try

    Return True   ' Success

  End Function

  ''' <summary>
  ''' Creates the directories within the given path string.
  ''' </summary>
  ''' <param name="filePath">Path to an existing folder or a file name.</param>
  ''' <returns>True if all directories were successfuly created, false if not.</returns>
  Public Shared Function CreateDirectories(ByVal filePath As String) As Boolean

    ' A folder path without a trailing separator yields its parent, e.g. "C:\a\b" gives "C:\a". So
    ' pass a file path or a folder path ending in a separator.
    Dim dir As String = Path.GetDirectoryName(filePath)
    Dim dirNotExist = Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir)
    If dirNotExist Then
      Directory.CreateDirectory(dir)
    End If
    ' This always returns True. Failures surface as exceptions from CreateDirectory.
    Return True
  End Function

  ''' <summary>
  ''' Returns the path of a temporary folder. Can be used for testing purposes. This folder
  ''' should be deleted if it is not required.
  ''' </summary>
  ''' <returns>Path to temp folder.</returns>
  Public Shared Function GetTempFolder() As String

    ' Only a name is chosen here. The folder is not created, so the caller must create it.
    Dim randomTempFolder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Do While Directory.Exists(randomTempFolder)
      randomTempFolder = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Loop
    Return randomTempFolder
  End Function

  ''' <summary>
  ''' A version of Path.Combine that allows more than 2 strings to be concantenated.
  ''' </summary>
  ''' <param name="pathTokens">List of path tokens.</param>
  ''' <returns>A number of tokens combined using the combine function.</returns>
  Public Shared Function CombinePathTokens(ByVal pathTokens As List(Of String)) As String
    ' Path.Combine restarts at any rooted token, e.g. "C:\a" and "\b" give "\b". Strip slashes
    ' first when joining split tokens.
    Return Path.Combine(pathTokens.ToArray)
  End Function

  ''' <summary>
  ''' Removes prepending and trailing Path.DirectorySeparatorChars from string elements in
  ''' the input list. Useful for splitting paths.
  ''' </summary>
  ''' <param name="pathTokens">The list of path tokens.</param>
  ''' <returns>Updated list of path tokens</returns>
  Public Shared Function RemoveLeadingAndTrailingSlashes(ByVal pathTokens As List(Of String)) As List(Of String)
    ' A null or empty list gives Nothing, not an empty list.
    If pathTokens Is Nothing OrElse pathTokens.Count = 0 Then Return Nothing

    Dim outputTokens As New List(Of String)
    Dim newToken As String = String.Empty
    Dim dirSeparator As Char = Path.DirectorySeparatorChar
    For i As Integer = 0 To pathTokens.Count - 1
      Dim s As String = pathTokens(i)
      ' The first token keeps its leading separator so a rooted path stays rooted. Only one
      ' character is removed, and only from one end, e.g. "\b\" gives "b\".
      If s.StartsWith(dirSeparator) AndAlso i <> 0 Then
        newToken = s.Remove(0, 1)
      ElseIf s.EndsWith(dirSeparator) Then
        newToken = s.Remove(s.Length - 1, 1)
      Else
        newToken = s
      End If
      outputTokens.Add(newToken)
    Next i

    Return outputTokens

  End Function

  ''' <summary>
  ''' A version of Path.Combine that allows 2 strings to be concantenated.
  ''' </summary>
  ''' <param name="leftPathToken">String on left side of Path to be concantenated.</param>
  ''' <param name="rightPathToken">String on right side of Path to be concantenated.</param>
  ''' <returns>The 2 given strings concatenated to form a Path.</returns>
  Public Shared Function CombinePathTokens(ByVal leftPathToken As String, _
    ByVal rightPathToken As String) _
    As String

    Dim outputStr As String
    Dim outputList As List(Of String)

    outputList = New List(Of String)
    outputList.Add(leftPathToken)
    outputList.Add(rightPathToken)
    outputStr = CombinePathTokens(outputList)

    Return outputStr

  End Function

  ''' <summary>
  ''' Gets the passed in string compacted to fit within the given width. An ellipsis may
  ''' be applied if the string is too long to fit in the given width.
  ''' </summary>
  ''' <param name="fullPath">A file path.</param>
  ''' <param name="width">The allowed width of the returned string in pixels.</param>
  ''' <param name="font">The font used to measure the string.</param>
  ''' <returns>The given string compacted to fit inside the given width.</returns>
  Public Shared Function CompactPath(ByVal fullPath As String, ByVal width As Integer, ByVal font As Font) As String

    If fullPath Is Nothing Then Return String.Empty

    ' Ellipsis shortening is easy to do.
    Dim outputString As String = String.Copy(fullPath)
    TextRenderer.MeasureText( _
        outputString, _
        font, _
        New Size(width, 0), _
        TextFormatFlags.PathEllipsis Or _
        TextFormatFlags.ModifyString)
    Return outputString

  End Function

  ''' <summary>
  ''' Open a path in windows explorer.
  ''' </summary>
  Public Shared Sub OpenFilePathInExplorer(path As String)
    If String.IsNullOrEmpty(path) Then Return
    If File.Exists(path) Then
      Using p As New Process()
        p.StartInfo.FileName = "explorer.exe"
        ' "/select," opens the parent folder with the file highlighted, while a folder is simply
        ' opened.
        p.StartInfo.Arguments = "/select," & path
        p.Start()
      End Using
    ElseIf Directory.Exists(path) Then
      Using p As New Process()
        p.StartInfo.FileName = "explorer.exe"
        p.StartInfo.Arguments = path
        p.Start()
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Tries to come up with a new file name that is unique within the given directory.
  ''' </summary>
  ''' <param name="path">The directory the file name must be unique in.</param>
  ''' <param name="file_name">The file name without extension.</param>
  ''' <param name="file_extension">The file extension, with or without a leading dot.</param>
  Public Shared Function GenerateNewFileName(path As String, file_name As String, file_extension As String) As String
    'Strip the dot from the file extension if there is one.
    Dim new_extension As String = file_extension
    ' The leading dot is stripped so the format below adds exactly one.
    If file_extension.StartsWith(".") Then
      new_extension = file_extension.Remove(0, 1)
    End If
    Dim new_file_name As String = String.Format("{0}.{1}", file_name, new_extension)
    'The file name is fine if it does not exist.
    Dim i As Integer = 0
    While File.Exists(IO.Path.Combine(path, new_file_name))
      ' The counter is appended with no separator and starts at 0, e.g. "report.txt" taken gives
      ' "report0.txt", then "report1.txt". Only the name is returned, and nothing reserves it.
      new_file_name = String.Format("{0}{1}.{2}", file_name, i, new_extension)
      i += 1
    End While
    Return new_file_name
  End Function

  ''' <summary>
  ''' Tries to come up with a new folder name that isn't already used in the provided path.
  ''' </summary>
  Public Shared Function GenerateNewFolderName(path As String, folder_name As String) As String
    'Test to see if the folder already exists.
    Dim new_folder_name As String = folder_name
    Dim i As Integer = 0
    While Directory.Exists(IO.Path.Combine(path, new_folder_name))
      ' The same numbering applies to folders, e.g. "Data" taken gives "Data0".
      new_folder_name = String.Format("{0}{1}", folder_name, i)
      i += 1
    End While
    Return new_folder_name
  End Function

  ''' <summary>
  ''' Remove illegal characters from file name.
  ''' </summary>
  ''' <param name="filename">file name.</param>
  ''' <param name="replaceChar">Replace invalid characters with this one.</param>
  Public Shared Function MakeSafeFilename(filename As String, replaceChar As Char) As String

    ' The invalid set includes both directory separators, so "a\b" with "_" becomes "a_b", one
    ' flat name.
    Dim fileNameChars As Char() = Path.GetInvalidFileNameChars()

    For i As Integer = 0 To fileNameChars.Length - 1
      Dim ch As Char = fileNameChars(i)
      filename = filename.Replace(ch, replaceChar)
    Next

    Return filename

  End Function

  ''' <summary>
  ''' Ensures that a filename uses valid characters.
  ''' </summary>
  Public Shared Function IsFilenameStringValid(fileName As String) As Boolean

    Dim returnVal As Boolean
    If String.IsNullOrWhiteSpace(fileName) Then Return False

    ' Only characters are checked, not reserved names or length.
    Dim containsInvalidChars As Boolean = fileName.Intersect(Path.GetInvalidFileNameChars()).Any()
    returnVal = Not containsInvalidChars

    Return returnVal
  End Function

  ''' <summary>
  ''' Ensures that a path uses valid characters. Note: This doesn't ensure that the path
  ''' directory, or file name specified, actually exists, but it will ensure no illegal
  ''' characters are present for the OS being run.
  ''' </summary>
  Public Shared Function IsPathStringValid(path As String) As Boolean

    Dim returnVal As Boolean
    If String.IsNullOrWhiteSpace(path) Then Return False

    ' Directory separators are valid path characters, so a full path passes here but fails
    ' IsFilenameStringValid.
    Dim containsInvalidChars As Boolean = path.Intersect(IO.Path.GetInvalidPathChars()).Any()
    returnVal = Not containsInvalidChars

    Return returnVal
  End Function

  ''' <summary>
  ''' Copies the files and directories from the source path to the destination path recursively.
  ''' </summary>
  ''' <param name="source_path">The source path.</param>
  ''' <param name="destination_path">The destination path.</param>
  ''' <param name="overwrite">If true existing files in the destination are overwritten.</param>
  Public Shared Sub CopyDirectory(ByVal source_path As String, ByVal destination_path As String, Optional ByVal overwrite As Boolean = False)
    ' A missing source is ignored silently.
    If (Not Directory.Exists(source_path)) Then
      Return
    End If
    If (Not Directory.Exists(destination_path)) Then
      Directory.CreateDirectory(destination_path)
    End If

    ' Copy over the files directly underneath the source folder to the destination directory.
    Dim source_file_paths() As String = Directory.GetFiles(source_path)
    Dim i As Integer = 0
    While (i < source_file_paths.Length)
      Dim source_file_path As String = source_file_paths(i)
      Dim destination_file_path As String = Path.Combine(destination_path, Path.GetFileName(source_file_path))
      Try
        ' An existing target is skipped silently unless overwrite is True.
        If (Not File.Exists(destination_file_path)) Then
          File.Copy(source_file_path, destination_file_path)
        ElseIf overwrite Then
          If (File.Exists(destination_file_path)) Then
            File.SetAttributes(destination_file_path, FileAttributes.Normal)
          End If
          File.Copy(source_file_path, destination_file_path, True)
        End If
      Catch x As IOException
        ' Both IO and access errors surface as IOException naming both paths. Files already copied
        ' stay, and the rest are not copied.
        Throw New IOException(String.Format(My.Resources.str_Attempting_to_copy_to_failed, source_file_path, destination_file_path), x)
      Catch x As UnauthorizedAccessException
        Throw New IOException(String.Format(My.Resources.str_Attempting_to_copy_to_failed, source_file_path, destination_file_path), x)
      End Try
      i += 1
    End While

    ' Handle the child directories.
    Dim source_child_dirs() As String = Directory.GetDirectories(source_path)
    Dim j As Integer = 0
    While (j < source_child_dirs.Length)
      Dim source_child_dir As String = source_child_dirs(j)
      Dim destination_child_dir As String = Path.Combine(destination_path, Path.GetFileName(source_child_dir))
      ' Files at each level are copied before recursing into child folders.
      CopyDirectory(source_child_dir, destination_child_dir, overwrite)
      j += 1
    End While
  End Sub

  ''' <summary>
  ''' Delete the contents of a directory.
  ''' </summary>
  Public Shared Sub DeleteDirectoryContents(directory_path As String, Optional root_directory As Boolean = True)
    'Make sure the current directory exists.
    If Not Directory.Exists(directory_path) Then Return

    'Delete all the files.
    Dim files() As String = Directory.GetFiles(directory_path)
    For x As Integer = 0 To files.Length - 1
      Dim file_name As String = files(x)
      If file_name IsNot Nothing Then
        ' A read-only or locked file makes File.Delete throw, leaving the directory partly
        ' emptied.
        File.Delete(file_name)
      End If
    Next

    'Delete any sub-directories.
    Dim sub_directories() As String = Directory.GetDirectories(directory_path)
    For x As Integer = 0 To sub_directories.Length - 1
      Dim sub_directory As String = sub_directories(x)
      If sub_directory IsNot Nothing Then
        ' Children get False so that each is removed once emptied, while the top folder is kept.
        DeleteDirectoryContents(sub_directory, False)
      End If
    Next

    'If this isn't the root directory, delete the empty directory itself.
    If Not root_directory Then Directory.Delete(directory_path)
  End Sub

#End Region

End Class
End Namespace
