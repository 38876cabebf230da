Namespace Common.Core
Partial Public Class User
#Region "routines for handling a default department code"
    ''' <summary>
    ''' Department codes of the user; the first is the default when none is set.
    ''' </summary>
    Public Property AllDeptCodes As New List(Of String)

    Private _defaultDeptCode As String = Nothing
    Public Property DefaultDeptCode() As String
        Get
            If _defaultDeptCode Is Nothing Then
                'with no default dept code specified, use the first in AllDeptCodes
                If Me.AllDeptCodes.Count > 0 Then
                    ' Caching here means later changes to AllDeptCodes keep this default until it
                    ' is set again.
                    _defaultDeptCode = Me.AllDeptCodes.Item(0)
                End If
            End If
            ' Returns Nothing while AllDeptCodes is empty.
            Return _defaultDeptCode
        End Get
        Set(ByVal value As String)
            _defaultDeptCode = value
        End Set
    End Property
#End Region

End Class
End Namespace
