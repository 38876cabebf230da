' Builds SVGStamp objects from XML text, embedded byte resources, zip archives and directory
' trees. Each ZIP overload funnels into the Stream version, which opens the archive read-only and
' makes one stamp per entry ending in .svg. LoadSVGFilesFromFolder walks a folder tree, loading
' loose .svg files and .zip archives and swallowing errors per file, so one unreadable file does
' not stop the scan. The named stamp loaders decode embedded byte resources through
' LoadSVGFromResource.
Imports System.IO
Imports System.Resources
Imports System.Xml.Linq
Imports Svg
Imports System.Reflection


Namespace SVG
Public Module SVGFactory

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function FromXmlString(ByVal xmlString As String) As SVGStamp
		Dim mDoc As XDocument = XDocument.Parse(xmlString)
		Return New SVGStamp(mDoc)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadSVGsFromZIP(ByVal file As String) As List(Of SVGStamp)
		Dim fsz As FileStream = New FileStream(file, FileMode.Open, FileAccess.Read)
		' The cast selects the Stream overload, so this call does not come back to the string
		' overload.
		Return LoadSVGsFromZIP(CType(fsz, Stream))
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadSVGsFromZIP(ByVal resource As Byte()) As List(Of SVGStamp)
		Dim ms As MemoryStream = New MemoryStream(resource)
		Return LoadSVGsFromZIP(CType(ms, Stream))
	End Function


	''' <summary>
	''' One stamp for each .svg entry of the archive; the archive closes the stream when done.
	''' </summary>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadSVGsFromZIP(ByVal stream As Stream) As List(Of SVGStamp)
		Dim result As List(Of SVGStamp) = New List(Of SVGStamp)()
		Using zip As Compression.ZipArchive = New Compression.ZipArchive(stream, Compression.ZipArchiveMode.Read)
			For Each entry As Compression.ZipArchiveEntry In zip.Entries
				' Folders and non-SVG entries in the archive are skipped; nested folders inside it
				' are not treated specially.
				If (Path.GetExtension(entry.Name) = ".svg") Then
					Using entryStream As Stream = entry.Open()
						' The stamp parses the entry while its stream is open, and that stream is
						' closed right after construction.
						result.Add(New SVGStamp(entryStream))
					End Using
				End If
			Next
		End Using
		Return result
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadSVGFromResource(ByVal resource As Byte()) As SVGStamp
		' The stamp parses the whole stream in its constructor, so the MemoryStream is not used
		' after this call.
		Dim ms As MemoryStream = New MemoryStream(resource)
		Dim stamp As SVGStamp = New SVGStamp(ms)
		Return stamp
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadDefaultStamp() As SVGStamp
		Return LoadSVGFromResource(My.Resources.question_circle)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadTriangleStamp() As SVGStamp
		Return LoadSVGFromResource(iRing.GlobalResources.Properties.Resources.triangle_rounded_outline)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadEmptyStamp() As SVGStamp
		Return LoadSVGFromResource(My.Resources.circle)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadTriangleOutlineStamp() As SVGStamp
		' Reads the same resource as LoadTriangleStamp; each call returns a new, separate stamp.
		Return LoadSVGFromResource(iRing.GlobalResources.Properties.Resources.triangle_rounded_outline)
	End Function

	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
	Public Function LoadSVGFilesFromFolder(root_folder As String, is_default_folder As Boolean) As List(Of SVGStamp)
		' A missing folder is created and seeded with the bundled archive only for the default
		' folder; for any other missing folder, Directory.GetFiles below throws.
		If Not Directory.Exists(root_folder) AndAlso is_default_folder Then
			CreateDefaultSVGFolder(root_folder)
		End If
		Dim result As List(Of SVGStamp) = New List(Of SVGStamp)()
		Dim files() As String =Directory.GetFiles(root_folder)
		Dim folders() As String = Directory.GetDirectories(root_folder)
		For Each folder As String In folders
			' Recursive calls pass False, so subfolders are never seeded, and all subfolder stamps
			' come before this folder's own files in the result.
			result.AddRange(LoadSVGFilesFromFolder(folder, False))
		Next
		For Each single_file As String In files
			If (Path.GetExtension(single_file) = ".svg") Then
				Try
					Dim stamp As SVGStamp = New SVGStamp(single_file)
					' Stamps with no document are dropped here; stamps from archives below are
					' added without this check.
					If (Not stamp.IsEmpty) Then
						result.Add(stamp)
					End If
				Catch e As Exception

				End Try
			ElseIf (Path.GetExtension(single_file) = ".zip") Then
				' A damaged archive is skipped as a whole, so none of its stamps are added even if
				' some entries are readable.
				Try
					Dim stamps As List(Of SVGStamp) = SVGFactory.LoadSVGsFromZIP(single_file)
					result.AddRange(stamps)
				Catch e As Exception

				End Try
			End If
		Next
		Return result
	End Function

End Module
End Namespace
