Imports System.Collections.ObjectModel, System.IO.Compression, System.IO

Namespace Common.Core
    Public Class ExplosiveCollection
        Inherits Collection(Of Explosive)

#Region "Constructor Section"
        ''' <summary>
        ''' Default Constructor
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Constructor with list
        ''' </summary>
        Public Sub New(ByVal list As List(Of Explosive))
            MyBase.New(list)
        End Sub
#End Region

#Region "File manipulation functions"
        'save and Load functions compress output using GZipStream. See
        '
        'http://msdn.microsoft.com/en-us/library/system.io.compression.gzipstream(v=vs.90).aspx

        Public Sub Save(ByVal path As String, ByVal file_extension As String)
            ' Save
            '
            ' Intent: save the components in the collection to individual file on disk
            ' 
            ' Inputs: path - the directory for saving files
            '         file_extension - extension used by the respective files
            '
            ' Outputs: {none}

            'For ExplosiveCollection, we'll save each explosive in its own file. The name will be {explosive.name} + file_extension.
            'This function is not responsible for deleting any unwanted files from the directory; it will merely save
            'the current state of the collection to disk.
            If Not Directory.Exists(path) Then
                ' Save throws on a missing folder, while Load returns an empty collection.
                Throw New DirectoryNotFoundException(String.Format(ur(541398752), path))
            End If

            If Me.Count = 0 Then Exit Sub

            For Each expl As Explosive In Me
                ' file_extension is appended as given, so it must include its own dot.
                Dim file_name As String = System.IO.Path.Combine(path, String.Format("{0}{1}", expl.Name, file_extension))
                ' FileMode.Create overwrites any existing file of the same name, so explosives
                ' with the same Name leave only the last one on disk. Disposing the GZipStream
                ' writes the gzip footer and closes the FileStream.
                Using zipStream As New GZipStream(New FileStream(file_name, FileMode.Create), CompressionMode.Compress)
                    expl.Write(zipStream, CType(1000, iRing.Aegis.Base.Version))
                End Using
            Next
        End Sub

        Public Shared Function Load(ByVal path As String, ByVal file_extension As String) As ExplosiveCollection
            ' Load
            '
            ' Intent: load an ExplosiveCollection from disk, getting each component from an individual file in the path directory
            ' 
            ' Inputs: path - the directory for loading files
            '         file_extension - extension used by the respective files
            '
            ' Outputs: the ExplosiveCollection

            If Not Directory.Exists(path) Then
                Return New ExplosiveCollection()
            End If
            Dim d_info As New DirectoryInfo(path)

            ' A three-character extension pattern also matches longer extensions that start with
            ' it.
            Dim components_files() As System.IO.FileInfo = d_info.GetFiles(String.Format("*{0}", file_extension), SearchOption.TopDirectoryOnly)

            If components_files Is Nothing OrElse components_files.Count = 0 Then
                Return New ExplosiveCollection()
            End If

            Dim return_collect As New ExplosiveCollection()
            For Each file_info As System.IO.FileInfo In components_files
                Dim expl As Explosive
                ' A file that cannot be decompressed or read throws out of Load, so no partial
                ' collection is returned.
                Using zipStream As New GZipStream(New FileStream(file_info.FullName, FileMode.Open, FileAccess.Read), CompressionMode.Decompress)
                    expl = New Explosive(zipStream)
                End Using
                ' Items come back in GetFiles order, which need not match the order they were
                ' saved in.
                return_collect.Add(expl)
            Next file_info
            Return return_collect
        End Function
#End Region

    End Class
End Namespace
