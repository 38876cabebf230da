Imports System.ComponentModel

Namespace Common.files
''' <summary>
''' For managing/storing file names to and from disk
''' </summary>
''' <remarks>Files names can have long and shortened file/directory names</remarks>
Public Class DataFileName
    Private _ExDirectoryFileName As String = ""
    ''' <summary>
    ''' Starts empty so the properties below never work on Nothing; an unset instance has an empty
    ''' FullPath.
    ''' </summary>
    Private _ShortDirectoryFileName As String = ""

    ''' <summary>
    ''' Constructs a datafile name object
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Constructs a datafile name object for the given full path
    ''' </summary>
    Public Sub New(ByVal fullPath As String)
        _ExDirectoryFileName = fullPath
        _ShortDirectoryFileName = fullPath
    End Sub

    Public ReadOnly Property FileName() As String
        Get
            ' With no backslash, LastIndexOf gives -1, so the whole string is returned; only
            ' backslash separates folders.
            Return _ShortDirectoryFileName.Substring(_ShortDirectoryFileName.LastIndexOf("\"c) + 1)
        End Get
    End Property

    Public ReadOnly Property FileExtension() As String
        Get
            Dim currentFileName As String = Me.FileName()
            ' The extension is returned without its dot, e.g. "report.csv" gives "csv".
            Return System.IO.Path.GetExtension(currentFileName).TrimStart("."c)
        End Get
    End Property

    ''' <summary>
    ''' Returns the file name with no directory and extension information
    ''' </summary>
    ''' <value>The name of the extensionless file.</value>
    Public ReadOnly Property ExtensionlessFileName() As String
        Get
            Dim currentFileName As String = Me.FileName()
            ' Cuts at the extension's start, e.g. "report.csv" gives "report".
            Return currentFileName.Substring(0, currentFileName.Length - System.IO.Path.GetExtension(currentFileName).Length)
        End Get
    End Property

    Public ReadOnly Property FullPath() As String
        Get
            Return _ShortDirectoryFileName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Me.FileName
    End Function

    Public Overloads Shared Operator =(ByVal dfn1 As DataFileName, ByVal dfn2 As DataFileName) As Boolean
        ' Two Nothing operands are equal and one Nothing is unequal; otherwise instances match by
        ' FullPath.
        If ((dfn1 Is Nothing) AndAlso (Not dfn2 Is Nothing)) Then
            Return False
        ElseIf ((Not dfn1 Is Nothing) AndAlso (dfn2 Is Nothing)) Then
            Return False
        ElseIf ((dfn1 Is Nothing) AndAlso (dfn2 Is Nothing)) Then
            Return True
        Else
            Return (dfn1.FullPath = dfn2.FullPath)
        End If
    End Operator

    Public Overloads Shared Operator <>(ByVal dfn1 As DataFileName, ByVal dfn2 As DataFileName) As Boolean
        ' Defined as the negation of = so the two operators never disagree.
        Return Not dfn1 = dfn2
    End Operator

End Class
End Namespace
