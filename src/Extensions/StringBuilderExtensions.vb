Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Namespace Extensions
<LicenseProvider(GetType(j.gg))>
Public Module StringBuilderExtensions
    ''' <summary>
    ''' Saves the data content of the StringBuilderter to the specified file using a UTF8 Encoding
    ''' </summary>
    ''' <param name="data">The StringBuilder to be saved</param>
    ''' <param name="file_name">Path to which the file will be saved</param>
    ''' <remarks></remarks>
    <Extension()>
    Public Sub Save(data As StringBuilder, file_name As String)
        ' The path is checked before the content, so an empty path throws even when there is
        ' nothing to write.
        If String.IsNullOrEmpty(file_name) Then Throw New ArgumentException("File path must not be nothing or empty")
        ' Empty content returns before the file is opened, so an existing file is left as it was.
        If data.Length = 0 Then Exit Sub
        ' Using will ensure that proper Disposing is done in case of a fault
        Using savefile As New FileStream(file_name, FileMode.Create, FileAccess.Write)
            ' UTF8Encoding(False) writes no byte order mark.
            Using filewriter As New StreamWriter(savefile, New UTF8Encoding(False))
                ' Start at the end of the file
                filewriter.BaseStream.Seek(0, SeekOrigin.End)
                ' Write the data
                filewriter.Write(data.ToString)
                filewriter.Flush()
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' The Netversion available in Visual Studio 2012 does not yet fully support
    ''' working with the clipboard. Causes the recalculate button to hang.
    ''' This text provides a simple tunnel
    ''' </summary>
    ''' <param name="data">Text to be copied to clipboard</param>
    ''' <remarks></remarks>
    <Extension()>
    Public Sub CopyDataToClipboard(data As StringBuilder)
        ' Unlike Save, empty content is an error here and not a silent no-op. Clipboard.SetText
        ' rejects empty text too.
        If data.Length = 0 Then Throw New ArgumentException("No Text to copy to clipboard provided")
        ' The Windows clipboard must be called from a single-threaded apartment thread.
        My.Computer.Clipboard.SetText(data.ToString)
    End Sub

    Sub New()
        LicenseManager.Validate(GetType(StringBuilderExtensions))
    End Sub
End Module
End Namespace
