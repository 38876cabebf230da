' Holds a licence's feature switches as three separate option sets: designer, analyzer and
' developer. Each set is a plain Boolean bag assigned through a Current* property. The Allow*
' properties are the read side. Each one checks a single flag and treats a missing option set as
' every feature off, so callers can query features before any set is assigned.
Namespace Licensing.Entities
	Public Class AegisLicense
		#Region "Inner classes"
		Public Class DesignerOptions
			Public Property Basic As Boolean
			Public Property BlockModelView As Boolean
			Public Property BlockModelEvaluation As Boolean
		End Class

		Public Class AnalyzerOptions
			Public Property Comparisons As Boolean
			Public Property Fields As Boolean
			Public Property AdvancedIsosurface As Boolean
			Public Property AdvancedCosting As Boolean
			Public Property [Break] As Boolean
		End Class

		Public Class DeveloperOptions
			Public Property None As Boolean
			Public Property DeveloperMode As Boolean
		End Class
		#End Region

		''' <summary>
		''' Any of these may be Nothing; the Allow* getters use short-circuit AndAlso, so a Nothing
		''' set yields False instead of a NullReferenceException.
		''' </summary>
		Public Property CurrentDesignerLicense As DesignerOptions
		Public Property CurrentAnalyzerLicense As AnalyzerOptions
		Public Property CurrentDeveloperLicense As DeveloperOptions

		Public ReadOnly Property AllowAdvancedIsosurface As Boolean
			Get
				Return CurrentAnalyzerLicense IsNot Nothing AndAlso CurrentAnalyzerLicense.AdvancedIsosurface
			End Get
		End Property

		Public ReadOnly Property AllowFields As Boolean
			Get
				Return CurrentAnalyzerLicense IsNot Nothing AndAlso CurrentAnalyzerLicense.Fields
			End Get
		End Property

		Public ReadOnly Property AllowAdvancedCosting As Boolean
			Get
				Return CurrentAnalyzerLicense IsNot Nothing AndAlso CurrentAnalyzerLicense.AdvancedCosting
			End Get
		End Property

		Public ReadOnly Property AllowBreak As Boolean
			Get
				Return CurrentAnalyzerLicense IsNot Nothing AndAlso CurrentAnalyzerLicense.Break
			End Get
		End Property

		''' <summary>
		''' Reads the designer set, unlike the other Allow* properties, so it stays False when only
		''' analyzer options are assigned.
		''' </summary>
		Public ReadOnly Property AllowBlockModelView As Boolean
			Get
				Return CurrentDesignerLicense IsNot Nothing AndAlso CurrentDesignerLicense.BlockModelView
			End Get
		End Property

		Public ReadOnly Property AllowComparisons As Boolean
			Get
				Return CurrentAnalyzerLicense IsNot Nothing AndAlso CurrentAnalyzerLicense.Comparisons
			End Get
		End Property
	End Class
End Namespace
