' Supplies two orderings for priming points: one by relativePosition, with a helper that returns a
' charge's priming points as a sorted copy, and one by distanceToCollar that places Nothing
' entries first.
Imports ZaltaLor.Common.Constants

Namespace Common.Core
Public Class PrimingPointPositionComparer
    Implements IComparer(Of PrimingPoint)

    Public Function Compare(p1 As PrimingPoint, p2 As PrimingPoint) As Integer Implements IComparer(Of PrimingPoint).Compare
        Return p1.relativePosition.CompareTo(p2.relativePosition)
    End Function

    Public Shared Function GetSortedPrimingPointsInCharge(c As Charge, Optional reverse As Boolean = False) As List(Of PrimingPoint)

        ' A missing charge or empty priming point collection yields a new empty list, never
        ' Nothing.
        If c Is Nothing OrElse c.primingPoints Is Nothing OrElse c.primingPoints.Count = 0 Then
            Return New List(Of PrimingPoint)
        End If

        Dim markList As List(Of PrimingPoint) = New List(Of PrimingPoint)(c.primingPoints.ToList())
        markList.Sort(New PrimingPointPositionComparer())
        ' Reversing the ascending result gives descending relativePosition; List.Sort is unstable,
        ' so ties can appear in any order.
        If reverse Then markList.Reverse()

        Return markList
    End Function

End Class

Public Class PrimingPointInHolePositionComparer
    Implements IComparer(Of PrimingPoint)

    Public Function Compare(p1 As PrimingPoint, p2 As PrimingPoint) As Integer Implements IComparer(Of PrimingPoint).Compare
        If p1 Is Nothing AndAlso p2 Is Nothing Then
            Return 0
        End If

        If p1 Is Nothing Then
            Return -1
        End If

        Dim p2IsNothing As Boolean = (p2 Is Nothing)

        If p2IsNothing Then
            Return 1
        End If
        Return p1.distanceToCollar.CompareTo(p2.distanceToCollar)
    End Function

End Class
End Namespace
