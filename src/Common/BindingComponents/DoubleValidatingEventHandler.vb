' Tells the caller to cancel validation when the finished text is not a double. It returns True
' whenever Double.TryParse with the current culture fails, including on empty text, and False
' otherwise.
Imports System.ComponentModel
Imports ZaltaLor.Common

Namespace Common.BindingComponents

    <LicenseProvider(GetType(DynamicLicenseProvider))>
    Public Class DoubleValidatingEventHandler
        Implements IDoubleValidatingEvent

        Shared Sub New()
            LicenseManager.Validate(GetType(DoubleValidatingEventHandler))
        End Sub

        ''' <summary>
        ''' Determines whether the value is cancelled.
        ''' </summary>
        ''' <param name="user_value"></param>
        ''' <returns></returns>
        Public Function CancelValidatingEvent(user_value As String) As Boolean Implements IDoubleValidatingEvent.CancelValidatingEvent
            Dim parsed_value As Double
            Dim cannot_convert As Boolean = Not Double.TryParse(user_value, parsed_value)

            If cannot_convert Then
                Return True
            End If

            Return False
        End Function

    End Class
End Namespace
