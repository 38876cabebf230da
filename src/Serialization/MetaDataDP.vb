' Copies a Core MetaData record's two author names and three optional dates into a plain package
' class and back, so these values can be stored without the record type itself. GetDataPackage
' fills a new package field by field, LoadFromDataPackage builds a new record from a package, and
' GetAcceptableTypeNames gives the record type's full name.
Imports System.ComponentModel

Namespace Serialization
<LicenseProvider(GetType(j.gg))>
Public Class MetaDataDP

    ''' <summary>
    ''' Runs once, before the class is first used; if license validation throws, the type
    ''' initializer fails and every later use of MetaDataDP fails with it.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(MetaDataDP))
    End Sub

    Public Property DateCreated As Nullable(Of DateTime)
    Public Property DateSurveyed As Nullable(Of DateTime)
    Public Property DateUpdated As Nullable(Of DateTime)
    Public Property CreatedBy As String
    Public Property UpdatedBy As String

    Public Shared Function GetDataPackage(ByVal cp As ZaltaLor.Common.Core.MetaData) As MetaDataDP
        Dim newdp As New MetaDataDP()
        newdp.CreatedBy = cp.CreatedBy
        newdp.UpdatedBy = cp.UpdatedBy
        newdp.DateCreated = cp.DateCreated
        newdp.DateUpdated = cp.DateUpdated
        newdp.DateSurveyed = cp.DateSurveyed
        Return newdp
    End Function

    Public Shared Function LoadFromDataPackage(ByVal dp As MetaDataDP) As ZaltaLor.Common.Core.MetaData
        ' A null package gives a null record, so callers get Nothing back rather than an empty
        ' MetaData.
        Dim isNothing As Boolean = dp Is Nothing
        If Not isNothing Then
            Dim tp As New ZaltaLor.Common.Core.MetaData
            tp.CreatedBy = dp.CreatedBy
            tp.UpdatedBy = dp.UpdatedBy
            tp.DateCreated = dp.DateCreated
            tp.DateUpdated = dp.DateUpdated
            tp.DateSurveyed = dp.DateSurveyed
            Return tp
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetAcceptableTypeNames() As String()
        Return New String() {"ZaltaLor.Common.Core.MetaData"}
    End Function
End Class

End Namespace
