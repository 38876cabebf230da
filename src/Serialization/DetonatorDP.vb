' Converts a Detonator to and from a flat package of public properties suited to serialization.
' GetDataPackage copies the scalar fields and wraps each pyrotechnic delay and leg length in its
' DataSaveClass. LoadFromDataPackage reverses this, rebuilding those objects through the
' DataSaveClass loader methods. Both return Nothing for Nothing input, and otherwise always give
' non-null lists, which may be empty. GetAcceptableTypeNames lists the type names under which a
' stored package is recognised.
Imports ZaltaLor.Common.Core

Namespace Serialization

	Public Class DetonatorDP
		Public Property DetonatorID As Integer
		Public Property Name As String
		''' <summary>
		''' Holds the detonator's ID property, not DetonatorID.
		''' </summary>
		Public Property ManufacturerName As String
		Public Property MiningMethod As String
		Public Property DataSource As String
		Public Property Comments As String
		Public Property IsPyrotechnic As Boolean
		Public Property PyrotechnicDelays As List(Of ZaltaLor.Common.Core.DetonatorDelay.DataSaveClass)  'Only for Pyrotechnic
		Public Property DelayScatter As Double  'Only for Electronic
		Public Property ElectronicMaxDelay As Double  'Only for Electronic
		Public Property LegLengths As List(Of ZaltaLor.Common.Core.DetonatorLegLength.DataSaveClass)
		''' <summary>
		''' Text description of the physical colour, separate from the drawing colour in
		''' DetonatorDisplayColor.
		''' </summary>
		Public Property Color As String
		Public Property SlackLength As Double
		Public Property DetonatorDisplayColor As System.Drawing.Color


		''' <summary>
		''' Builds a package from a live detonator, the inverse of LoadFromDataPackage.
		''' </summary>
		Public Shared Function GetDataPackage(ByVal item As ZaltaLor.Common.Core.Detonator) As DetonatorDP

			If item Is Nothing Then Return Nothing

			Dim retVal As New DetonatorDP
			retVal.DetonatorID = item.DetonatorID
			' Name carries ID, and LoadFromDataPackage maps it back to ID.
			retVal.Name = item.ID
			retVal.ManufacturerName = item.ManufacturerName
			retVal.MiningMethod = item.MiningMethod
			retVal.DataSource = item.DataSource
			retVal.Comments = item.Comments
			retVal.IsPyrotechnic = item.IsPyrotechnic

			'Pyrotechnic Delays
			retVal.PyrotechnicDelays = New List(Of ZaltaLor.Common.Core.DetonatorDelay.DataSaveClass)
			' A null or empty source list leaves an empty list in the package, so readers can loop
			' without a null check.
			If Not item.PyrotechnicDelays Is Nothing AndAlso item.PyrotechnicDelays.Count > 0 Then
				For Each d As ZaltaLor.Common.Core.DetonatorDelay In item.PyrotechnicDelays
					retVal.PyrotechnicDelays.Add(New ZaltaLor.Common.Core.DetonatorDelay.DataSaveClass(d))
				Next
			End If

			'Electronic
			retVal.DelayScatter = item.DelayScatter
			retVal.ElectronicMaxDelay = item.ElectronicMaxDelay

			'Leg Lengths
			retVal.LegLengths = New List(Of ZaltaLor.Common.Core.DetonatorLegLength.DataSaveClass)
			If Not item.LegLengths Is Nothing AndAlso item.LegLengths.Count > 0 Then
				For Each ll As ZaltaLor.Common.Core.DetonatorLegLength In item.LegLengths
					retVal.LegLengths.Add(New ZaltaLor.Common.Core.DetonatorLegLength.DataSaveClass(ll))
				Next
			End If

			retVal.Color = item.PhysicalDetonatorColorDescription
			'v7.0.4
			retVal.SlackLength = item.SlackLength
			retVal.DetonatorDisplayColor = item.DetonatorDisplayColor

			Return retVal

		End Function

		''' <summary>
		''' Rebuilds a detonator from a package. A null list in the package becomes an empty list.
		''' </summary>
		Public Shared Function LoadFromDataPackage(ByVal dp As DetonatorDP) As ZaltaLor.Common.Core.Detonator

			If dp Is Nothing Then Return Nothing

			Dim retVal As New ZaltaLor.Common.Core.Detonator
			retVal.DetonatorID = dp.DetonatorID
			retVal.ID = dp.Name
			retVal.ManufacturerName = dp.ManufacturerName
			retVal.MiningMethod = dp.MiningMethod
			retVal.DataSource = dp.DataSource
			retVal.Comments = dp.Comments
			retVal.IsPyrotechnic = dp.IsPyrotechnic
			retVal.DelayScatter = dp.DelayScatter
			retVal.ElectronicMaxDelay = dp.ElectronicMaxDelay

			retVal.PhysicalDetonatorColorDescription = dp.Color
			'V7.0.4
			retVal.SlackLength = dp.SlackLength
			' This must be set before the leg-length loop below, which uses it as the fallback
			' colour.
			retVal.DetonatorDisplayColor = dp.DetonatorDisplayColor

			'Pyrotechnic Delays
			retVal.PyrotechnicDelays = New List(Of ZaltaLor.Common.Core.DetonatorDelay)
			If Not dp.PyrotechnicDelays Is Nothing AndAlso dp.PyrotechnicDelays.Count > 0 Then
				For Each d As ZaltaLor.Common.Core.DetonatorDelay.DataSaveClass In dp.PyrotechnicDelays
					retVal.PyrotechnicDelays.Add(ZaltaLor.Common.Core.DetonatorDelay.DataSaveClass.LoadToDetonatorDelayObject(d))
				Next
			End If

			'Leg Lengths
			retVal.LegLengths = New List(Of ZaltaLor.Common.Core.DetonatorLegLength)
			If Not dp.LegLengths Is Nothing AndAlso dp.LegLengths.Count > 0 Then
				For Each ll As ZaltaLor.Common.Core.DetonatorLegLength.DataSaveClass In dp.LegLengths
					Dim l As ZaltaLor.Common.Core.DetonatorLegLength = ZaltaLor.Common.Core.DetonatorLegLength.DataSaveClass.LoadToDetonatorLegLengthObject(ll)
					' A leg length whose colour is the default Color inherits the detonator's
					' display colour. If that is also the default, it gets HotPink. For example, a
					' leg with no colour on a Blue detonator becomes Blue.
					If l.Color = Nothing Then
						l.Color = If(retVal.DetonatorDisplayColor <> Nothing, retVal.DetonatorDisplayColor, System.Drawing.Color.HotPink)
					End If
					retVal.LegLengths.Add(l)
				Next
			End If

			Return retVal

		End Function

		Public Shared Function GetAcceptableTypeNames() As String()

			' Both names are accepted, so packages stored under either type name can be read.
			Dim retVal() As String = {"Xelorium.DetonatorDP", "ZaltaLor.Serialization.DetonatorDP"}
			Return retVal

		End Function
	End Class
End Namespace
