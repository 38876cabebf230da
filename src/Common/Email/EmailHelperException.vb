' EmailHelper throws this exception to wrap Outlook and other mail failures, keeping the original
' exception as the inner exception where one is given.
Imports System.Runtime.Serialization

Namespace Common.Email
    Public Class EmailHelperException
        Inherits Exception
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' Rebuilds the exception from serialized data during deserialization.
        ''' </summary>
        <System.Security.SecuritySafeCritical()>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
