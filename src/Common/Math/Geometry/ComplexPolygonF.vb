Imports System.ComponentModel

Namespace Common.Math.Geometry
''' <summary>
''' Complex Polygon with holes
''' </summary>
<LicenseProvider(GetType(myLicenseProvider))>
Public Class ComplexPolygonF
    ''' <summary>
    ''' Polygon outter
    ''' </summary>
    Private m_outterPolygon As PolygonF
    ''' <summary>
    ''' holes
    ''' </summary>
    Private m_Holes As List(Of PolygonF)

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New(outterPolygon As PolygonF, polygonHoles As List(Of PolygonF))
        m_outterPolygon = outterPolygon
        ' Both references are stored as given, not copied, so later changes by the caller show up
        ' here. Either may be Nothing.
        m_Holes = polygonHoles
    End Sub

    ''' <summary>
    ''' Outside boundary
    ''' </summary>
    Public ReadOnly Property OutsidePolygon() As PolygonF
        Get
            Return m_outterPolygon
        End Get
    End Property
    ''' <summary>
    ''' Holes
    ''' </summary>
    Public ReadOnly Property PolygonHoles() As List(Of PolygonF)
        Get
            ' Created on first read, so this property never returns Nothing, even when the
            ' constructor got Nothing.
            If m_Holes Is Nothing Then
                m_Holes = New List(Of PolygonF)
            End If
            Return m_Holes
        End Get
    End Property

    Shared Sub New()
        ' The license is checked once per type before first use.
        LicenseManager.Validate(GetType(ComplexPolygonF))
    End Sub

End Class
End Namespace
