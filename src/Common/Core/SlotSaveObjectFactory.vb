' Converts slot patterns and their holes to and from plain save objects, and writes or reads those
' objects as JSON files in a folder tree. Saving runs SaveFileToFolder, then SaveToFile, then
' CreateSaveObject, which maps each hole and hands the boundary to GeometrySaveObjectFactory.
' Loading runs the reverse path through LoadFilesFromFolder, LoadFromFile and OpenSaveObject. Both
' folder methods create the root folder when it is missing, and they show per-file failures in a
' message box instead of throwing them.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports iRing.Utilities.Strings
Imports ZaltaLor.Common.files
Imports ZaltaLor.Common.Math.Geometry

Namespace Common.Core
Public Module SlotSaveObjectFactory
    ''' <summary>
    ''' Saves a slot pattern to a file. If a slot with the same name already exists, a new filename will be generated.
    ''' </summary>
    ''' <param name="extension">The extension of the file to create, including .</param>
    ''' <returns>The route path of the created file</returns>
    Public Function SaveFileToFolder(ByVal slot_pattern As SlotPattern, ByVal root_folder As String, ByVal extension As String, Optional overwrite As Boolean = False) As String
        If Not Directory.Exists(root_folder) Then
            Directory.CreateDirectory(root_folder)
        End If

        ' The cleaned pattern ID is the base name. When overwriting, the extension is appended as
        ' is, so the same path is reused.
        Dim fileName As String = slot_pattern.ID.CleanFileName
        If overwrite Then
            fileName += extension
        Else
            ' Otherwise Paths.GenerateNewFileName builds the name from the folder, the base name
            ' and the extension.
            fileName = Paths.GenerateNewFileName(root_folder, fileName, extension)
        End If

        Dim filepath As String = Path.Combine(root_folder, fileName)
        ' A failed save is only shown to the user, and the path is still returned even if no file
        ' was written.
        Try
            SaveToFile(slot_pattern, filepath)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return filepath
    End Function

    ''' <summary>
    ''' Subfolders are searched before the current folder's files, so patterns from nested folders
    ''' come first in the result.
    ''' </summary>
    Public Function LoadFilesFromFolder(ByVal root_folder As String, ByVal [extension] As String) As List(Of SlotPattern)
        If Not Directory.Exists(root_folder) Then
            Directory.CreateDirectory(root_folder)
        End If
        Dim files() = Directory.GetFiles(root_folder)
        Dim dirs() = Directory.GetDirectories(root_folder)
        Dim ls As New List(Of SlotPattern)
        'Loop through all the subdirectories first
        For Each fn In dirs
            'Recursion
            ls.AddRange(LoadFilesFromFolder(fn, [extension]))
        Next
        'Loop through the files in the current directory
        For Each fl In files
            ' The match ignores case and needs the leading dot, because Path.GetExtension includes
            ' it: ".json" matches "A.JSON", but "json" matches nothing.
            If Not String.Equals(Path.GetExtension(fl), [extension], StringComparison.InvariantCultureIgnoreCase) Then
                Continue For
            End If
            ' A file that fails to load is reported and skipped, and the remaining files still
            ' load.
            Try
                ls.Add(LoadFromFile(fl))
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Next
        Return ls
    End Function

    Public Sub SaveToFile(ByVal slot_pattern As SlotPattern, ByVal file_name As String)
        Dim save_obj As SlotPatternSaveClass
        ' An empty or null path makes the save do nothing, without any message.
        If String.IsNullOrEmpty(file_name) Then
            Exit Sub
        End If
        save_obj = CreateSaveObject(slot_pattern)
        Dim ser As JsonSerializerSettings = Serialization.JSONHelper.DefaultJSONSerializationSettingsDefaultAndNullValues
        ' Full assembly names are used for type names, and LoadFromFile sets the same option so
        ' saved files are read back consistently.
        ser.TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Full
        Serialization.JSONHelper.SerializeToFile(save_obj, file_name, ser)
    End Sub

    Public Function LoadFromFile(ByVal file_name As String) As SlotPattern
        Dim ser As JsonSerializerSettings = Serialization.JSONHelper.DefaultJSONSerializationSettingsDefaultAndNullValues
        ser.TypeNameAssemblyFormatHandling = TypeNameAssemblyFormatHandling.Full
        Dim rslt = Serialization.JSONHelper.DeserializeFromFile(Of SlotPatternSaveClass)(file_name, ser)
        Dim pattern = OpenSaveObject(rslt)
        ' Recording the path here is what lets DeleteFromFile later find this pattern's file.
        pattern.FileName = file_name
        Return pattern
    End Function

    ''' <summary>
    ''' Deletes the slot file from the file system and the folder
    ''' </summary>
    Public Sub DeleteFromFile(ByVal slot As SlotPattern)
        Dim fpath As String
        ' Each guard returns quietly: no pattern, no recorded path, or a file that no longer
        ' exists.
        If slot Is Nothing Then
            Exit Sub
        End If
        fpath = slot.FileName
        If String.IsNullOrEmpty(fpath) Then
            Exit Sub
        End If
        If Not File.Exists(fpath) Then
            Exit Sub
        End If
        File.Delete(fpath)
    End Sub

    Public Function CreateSaveObject(ByVal pattern As SlotPattern) As SlotPatternSaveClass
        ' A null pattern gives a null save object.
        If pattern Is Nothing Then
            Return Nothing
        End If

        Dim so = New SlotPatternSaveClass
        Dim holes As New List(Of SlotPatternHoleSaveClass)
        ' Holes that map to Nothing are dropped, so the saved list can be shorter than
        ' pattern.Holes.
        For Each h In pattern.Holes
            Dim h2 = CreateSaveObject(h)
            If h2 Is Nothing Then
                Continue For
            End If
            holes.Add(h2)
        Next
        With so
            .ID = pattern.ID
            .Description = pattern.Description
            .Holes = holes
            ' Boundary conversion is left to the geometry factory.
            .boundary = GeometrySaveObjectFactory.CreateSaveObject(pattern.Boundary)
        End With
        Return so
    End Function

    Public Function OpenSaveObject(ByVal so As SlotPatternSaveClass) As SlotPattern
        If so Is Nothing Then
            Return Nothing
        End If
        ' Holes are rebuilt into this collection type and passed to the SlotPattern constructor,
        ' skipping any that map to Nothing.
        Dim holes As New ZaltaLor.Common.DataStructures.ObservableCollectionWithElementPropertyChanged(Of SlotPatternHole)
        For Each h In so.Holes
            Dim h2 = OpenSaveObject(h)
            If h2 Is Nothing Then
                Continue For
            End If
            holes.Add(h2)
        Next

        Dim bndy = GeometrySaveObjectFactory.OpenSaveObject(so.boundary)

        Return New SlotPattern(so.ID, so.Description, holes, bndy)

    End Function

    Public Function CreateSaveObject(ByVal hole As SlotPatternHole) As SlotPatternHoleSaveClass
        If hole Is Nothing Then
            Return Nothing
        End If
        Dim so As New SlotPatternHoleSaveClass
        With so
            .ID = hole.ID
            .X = hole.X
            .Y = hole.Y
            ' A new list is created so that the save object does not share its radii list with the
            ' hole.
            .Radii = New List(Of Double)(hole.Radii)
            .Loaded = hole.Loaded
            .Sequence = hole.Sequence
        End With
        Return so
    End Function

    Public Function OpenSaveObject(ByVal so As SlotPatternHoleSaveClass) As SlotPatternHole
        If so Is Nothing Then
            Return Nothing
        End If
        With so
            ' The arguments must stay in the constructor's order (ID, X, Y, radii, loaded,
            ' sequence); ToArray gives the new hole its own array.
            Return New SlotPatternHole(.ID, .X, .Y, .Radii.ToArray, .Loaded, .Sequence)
        End With
    End Function
End Module

End Namespace
