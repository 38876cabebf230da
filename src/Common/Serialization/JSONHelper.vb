Imports System.IO
Imports Newtonsoft.Json

Namespace Common.Serialization
    ''' <summary>
    ''' JSON text through Newtonsoft.Json: objects to and from strings and files, and images as
    ''' base-64 PNG strings.
    ''' </summary>
    Public Module JSONHelper

        ''' <summary>
        ''' Settings that write default and null values too, so a package keeps every member.
        ''' </summary>
        Public Function DefaultJSONSerializationSettingsDefaultAndNullValues() As JsonSerializerSettings
            ' A new settings object is built on each call, so a caller may change it without
            ' affecting other callers; every other option stays at Newtonsoft's defaults.
            Return New JsonSerializerSettings With {
                .DefaultValueHandling = DefaultValueHandling.Include,
                .NullValueHandling = NullValueHandling.Include}
        End Function

        Public Function Serialize(Of T)(value As T, Optional settings As JsonSerializerSettings = Nothing) As String
            ' Passing Nothing for settings makes JsonConvert use its default settings, which is
            ' what callers get when they omit the argument.
            Return JsonConvert.SerializeObject(value, settings)
        End Function

        Public Function Deserialize(Of T)(text As String, Optional settings As JsonSerializerSettings = Nothing) As T
            Return JsonConvert.DeserializeObject(Of T)(text, settings)
        End Function

        Public Sub SerializeToFile(Of T)(value As T, fileName As String, Optional settings As JsonSerializerSettings = Nothing)
            ' Any existing file is replaced, and the whole JSON text is built in memory before
            ' anything is written.
            File.WriteAllText(fileName, Serialize(value, settings))
        End Sub

        Public Function DeserializeFromFile(Of T)(fileName As String, Optional settings As JsonSerializerSettings = Nothing) As T
            ' The whole file is read into memory first; a missing file throws from
            ' File.ReadAllText before any JSON parsing starts.
            Return Deserialize(Of T)(File.ReadAllText(fileName), settings)
        End Function

        ''' <summary>
        ''' Nothing gives Nothing.
        ''' </summary>
        Public Function ImageToString(image As Image) As String
            If image Is Nothing Then Return Nothing
            Using ms As New MemoryStream()
                ' PNG is used whatever format the image came from, so StringToImage always reads
                ' back a PNG and the original format is lost.
                image.Save(ms, Imaging.ImageFormat.Png)
                Return System.Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        Public Function StringToImage(text As String) As Image
            If text Is Nothing Then Return Nothing
            ' The MemoryStream is not disposed because Image.FromStream needs its stream open for
            ' the life of the image; text that is not valid base-64 throws a FormatException.
            Return Image.FromStream(New MemoryStream(System.Convert.FromBase64String(text)))
        End Function

    End Module
End Namespace
