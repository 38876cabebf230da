' Holds an ordered list of priming rules with deep copying and value equality. Clone copies each
' rule through its own Clone, and Equals compares two lists position by position, treating a
' missing list as empty.
Namespace Common.Core
Public Class PrimingRuleList
    Public Property Rules As List(Of PrimingRule)
    Public Sub New(lst As List(Of PrimingRule))
        Rules = lst
    End Sub

    Public Const PI_RULES As String = "Rules"

    Public Function Clone() As PrimingRuleList
        ' A missing or empty list clones to a fresh empty list, so the copy's Rules is never
        ' Nothing.
        If Me.Rules Is Nothing OrElse Me.Rules.Count = 0 Then
            Return New PrimingRuleList(New List(Of PrimingRule)())
        Else
            Dim newList As New List(Of PrimingRule)
            newList.AddRange(From rule In Me.Rules Select clonedRule = rule.Clone())
            Return New PrimingRuleList(newList)
        End If
    End Function
#Region "Equality Members"

    Public Overrides Function Equals(obj As Object) As Boolean
        If Object.ReferenceEquals(Me, obj) Then
            Return True
        ElseIf obj Is Nothing OrElse Not obj.[GetType]().Equals(Me.[GetType]()) Then
            Return False
        Else
            Dim other = DirectCast(obj, PrimingRuleList)

            ' A Nothing list counts as zero rules, so Nothing versus an empty list passes the
            ' count check and the loop never runs, giving True.
            Dim myCount As Integer = If(Me.Rules Is Nothing, 0, Me.Rules.Count)
            Dim otherCount As Integer = If(other.Rules Is Nothing, 0, other.Rules.Count)
            If Not myCount = otherCount Then
                Return False
            Else
                For rulePosition As Integer = 0 To myCount - 1 Step 1
                    If Not Me.Rules(rulePosition).Equals(other.Rules(rulePosition)) Then
                        Return False
                    End If
                Next
                Return True
            End If
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return iRing.Utilities.HashCodes.CreateHashCode()
    End Function
#End Region
End Class
End Namespace
