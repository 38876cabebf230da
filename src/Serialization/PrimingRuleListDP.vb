' Packs a PrimingRuleList's rules into a list of PrimingRuleDP and unpacks them again, one rule at
' a time through PrimingRuleDP.
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Common.Math.Geometry
Imports ZaltaLor.Common.ObjectStyles

Namespace Serialization
	''' <summary>
	''' PrimingRuleList数据包
	''' </summary>
	Public Class PrimingRuleListDP
		Public Property Rules As List(Of PrimingRuleDP)

		''' <summary>
		''' 获取指定PrimingRuleList的数据包
		''' </summary>
		''' <param name="p"></param>
		''' <returns></returns>
		Public Shared Function GetDataPackage(ByVal p As PrimingRuleList) As PrimingRuleListDP
			Dim dp As PrimingRuleListDP = Nothing
			If dp Is Nothing Then
				dp = New PrimingRuleListDP
			End If

			' A Nothing or empty rule list leaves Rules as Nothing rather than an empty list.
			If p.Rules IsNot Nothing AndAlso p.Rules.Count > 0 Then
				dp.Rules = New List(Of PrimingRuleDP)
				For Each rule As PrimingRule In p.Rules
					dp.Rules.Add(PrimingRuleDP.GetDataPackage(rule))
				Next
			End If

			Return dp
		End Function

		Public Shared Function LoadFromDataPackage(ByVal dp As PrimingRuleListDP) As PrimingRuleList
			If dp Is Nothing Then
				Return Nothing
			End If

			Dim rules As List(Of PrimingRule) = New List(Of PrimingRule)

			' A Nothing Rules and an empty Rules are treated alike. So a list with zero rules
			' packs to Rules = Nothing and loads back as a PrimingRuleList built from an empty
			' list.
			If dp.Rules IsNot Nothing AndAlso dp.Rules.Count > 0 Then
				For Each rule As PrimingRuleDP In dp.Rules
					rules.Add(PrimingRuleDP.LoadFromDataPackage(rule))
				Next
			End If

			Return New PrimingRuleList(rules)
		End Function

		Public Shared Function GetAcceptableTypeNames() As String()
			Return {
				 KeyNames.PrimingRuleList
			}
		End Function
	End Class


End Namespace
