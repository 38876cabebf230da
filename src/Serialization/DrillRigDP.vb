' Holds a flat copy of a DrillRig and converts between the two. GetDataPackage copies each rig
' value into a new DrillRigDP, and LoadFromDataPackage copies them back into a new DrillRig. The
' angular conventions, hole diameters and fixed pivots are each converted through their own DP
' class's matching method rather than shared. Each direction builds new lists for the nested
' items, so a package and its rig never share a list instance. GetAcceptableTypeNames supplies the
' two type names tied to this package.
Imports ZaltaLor.Common.Core

Namespace Serialization
	Public Class DrillRigDP
		Public Property DrillRigID As Integer
		Public Property Name As String
		Public Property Manufacturer As String

		Public Property Width As Double
		Public Property Height As Double
		Public Property Length As Double
		Public Property PivotPointHeight As Double
		Public Property PivotPlaneDistance As Double

		Public Property MastLength As Double
		Public Property MastWidth As Double
		Public Property MastRockDrillLength As Double
		Public Property MastPivotOffset As Double

		Public Property LeftWallOffset As Double
		Public Property RightWallOffset As Double

		''' <summary>
		''' Both conventions are converted by AngularConverterDP.GetDataPackage or
		''' LoadFromDataPackage, not assigned by reference.
		''' </summary>
		Public Property RotationAngularConvention As AngularConverterDP
		Public Property DumpAngularConvention As AngularConverterDP

		Public Property IgnoreRotationLimit As Boolean
		Public Property LeftRotationAngleLimit As Double
		Public Property RightRotationAngleLimit As Double

		Public Property DumpForwardLimit As Double
		Public Property DumpBackLimit As Double

		Public Property MaximumHoleLength As Double
		Public Property RodLength As Double
		Public Property RodCarouselCapacity As Integer

		''' <summary>
		''' After either conversion method this list is never Nothing; it is empty when the source
		''' had none.
		''' </summary>
		Public Property AvailableHoleDiameters As List(Of DrillRigHoleDiameterDP)
		Public Property Comments As String
		Public Property IREDESTransformation As Integer
		Public Property PivotRegionType As Common.Core.DrillRigPivotType.TypeOfDrillPivotRegion
		Public Property FixedPivots As List(Of PivotDP)
		''' <summary>
		''' Copied on its own, so it can be True while FixedPivots is empty; the conversions do not
		''' check the two against each other.
		''' </summary>
		Public Property UseFixedPivots As Boolean

		''' <summary>
		''' Unlike LoadFromDataPackage, item is not tested for Nothing here, so a Nothing item
		''' throws NullReferenceException on the first property read in the initializer.
		''' </summary>
		Public Shared Function GetDataPackage(item As DrillRig) As DrillRigDP
			Dim result As DrillRigDP
			' The Do loop runs once and ends at Exit Do; it only gives the body a block that a
			' check could leave early.
			Do
				Dim dp = New DrillRigDP() With {
						.DrillRigID = item.DrillRigID,
						.Name = item.Name,
						.Manufacturer = item.Manufacturer,
						.Width = item.Width,
						.Height = item.Height,
						.Length = item.Length,
						.PivotPointHeight = item.PivotPointHeight,
						.PivotPlaneDistance = item.PivotPlaneDistance,
						.MastLength = item.MastLength,
						.MastWidth = item.MastWidth,
						.MastRockDrillLength = item.MastRockDrillLength,
						.MastPivotOffset = item.MastPivotOffset,
						.LeftWallOffset = item.LeftWallOffset,
						.RightWallOffset = item.RightWallOffset,
						.RotationAngularConvention = AngularConverterDP.GetDataPackage(item.RotationAngularConvention),
						.DumpAngularConvention = AngularConverterDP.GetDataPackage(item.DumpAngularConvention),
						.IgnoreRotationLimit = item.IgnoreRotationLimit,
						.LeftRotationAngleLimit = item.LeftRotationAngleLimit,
						.RightRotationAngleLimit = item.RightRotationAngleLimit,
						.DumpForwardLimit = item.DumpForwardLimit,
						.DumpBackLimit = item.DumpBackLimit,
						.MaximumHoleLength = item.MaximumHoleLength,
						.RodLength = item.RodLength,
						.RodCarouselCapacity = item.RodCarouselCapacity,
						.AvailableHoleDiameters = New List(Of DrillRigHoleDiameterDP)()
					}
				' A source list that is Nothing or empty leaves dp's new empty list as it is. For
				' example, a rig with Nothing diameters yields a package with zero diameters, not
				' a Nothing list.
				If item.AvailableHoleDiameters IsNot Nothing AndAlso item.AvailableHoleDiameters.Count > 0 Then
					For Each hd As DrillRigHoleDiameter In item.AvailableHoleDiameters
						dp.AvailableHoleDiameters.Add(DrillRigHoleDiameterDP.GetDataPackage(hd))
					Next
				End If
				dp.Comments = item.Comments
				dp.IREDESTransformation = item.IREDESTransformation
				dp.PivotRegionType = item.PivotRegionType
				' The list is created before the check so that, as with the diameters, a rig with
				' no fixed pivots still gives a non-null empty list.
				dp.FixedPivots = New List(Of PivotDP)

				If item.FixedPivots IsNot Nothing AndAlso item.FixedPivots.Count > 0 Then
					For Each fixedPivot As Pivot In item.FixedPivots
						dp.FixedPivots.Add(PivotDP.GetDataPackage(fixedPivot))
					Next
				End If

				dp.UseFixedPivots = item.UseFixedPivots

				result = dp
				Exit Do

			Loop


			Return result
		End Function

		''' <summary>
		''' A Nothing package returns Nothing instead of throwing, so callers must check the result.
		''' </summary>
		Public Shared Function LoadFromDataPackage(dp As DrillRigDP) As DrillRig
			Dim result As DrillRig
			Do
				If dp Is Nothing Then
					result = Nothing
					Exit Do
				End If


				' The initializer covers the scalar values; the lists and the values that follow
				' it are set afterwards, and the order of those assignments does not affect the
				' result.
				Dim rig = New DrillRig() With {
						.DrillRigID = dp.DrillRigID,
						.Name = dp.Name,
						.Manufacturer = dp.Manufacturer,
						.Width = dp.Width,
						.Height = dp.Height,
						.Length = dp.Length,
						.PivotPointHeight = dp.PivotPointHeight,
						.PivotPlaneDistance = dp.PivotPlaneDistance,
						.MastLength = dp.MastLength,
						.MastWidth = dp.MastWidth,
						.MastRockDrillLength = dp.MastRockDrillLength,
						.MastPivotOffset = dp.MastPivotOffset,
						.LeftWallOffset = dp.LeftWallOffset,
						.RightWallOffset = dp.RightWallOffset,
						.RotationAngularConvention = AngularConverterDP.LoadFromDataPackage(dp.RotationAngularConvention),
						.DumpAngularConvention = AngularConverterDP.LoadFromDataPackage(dp.DumpAngularConvention),
						.IgnoreRotationLimit = dp.IgnoreRotationLimit,
						.LeftRotationAngleLimit = dp.LeftRotationAngleLimit,
						.RightRotationAngleLimit = dp.RightRotationAngleLimit,
						.DumpForwardLimit = dp.DumpForwardLimit,
						.DumpBackLimit = dp.DumpBackLimit,
						.MaximumHoleLength = dp.MaximumHoleLength,
						.RodLength = dp.RodLength,
						.RodCarouselCapacity = dp.RodCarouselCapacity,
						.AvailableHoleDiameters = New List(Of DrillRigHoleDiameter)()
					}
				' Each DrillRigHoleDiameterDP is rebuilt by its own LoadFromDataPackage, keeping
				' the package's order.
				If dp.AvailableHoleDiameters IsNot Nothing AndAlso dp.AvailableHoleDiameters.Count > 0 Then
					For Each holeDiameterDP As DrillRigHoleDiameterDP In dp.AvailableHoleDiameters
						rig.AvailableHoleDiameters.Add(DrillRigHoleDiameterDP.LoadFromDataPackage(holeDiameterDP))
					Next
				End If
				rig.Comments = dp.Comments
				rig.IREDESTransformation = dp.IREDESTransformation

				rig.PivotRegionType = dp.PivotRegionType
				' A package whose FixedPivots is Nothing, as with one from a source that never set
				' it, still loads as a rig with an empty pivot list.
				rig.FixedPivots = New List(Of Pivot)

				If dp.FixedPivots IsNot Nothing AndAlso dp.FixedPivots.Count > 0 Then
					For Each fixedPivot As PivotDP In dp.FixedPivots
						rig.FixedPivots.Add(PivotDP.LoadFromDataPackage(fixedPivot))
					Next
				End If

				rig.UseFixedPivots = dp.UseFixedPivots

				result = rig
				Exit Do

			Loop

			Return result
		End Function

		Public Shared Function GetAcceptableTypeNames() As String()
			' GetType(DrillRigDP).Name gives "DrillRigDP", so the array is always {"DrillRigDP",
			' "DrillRig"}.
			Return New String() {GetType(DrillRigDP).Name, "DrillRig"}
		End Function
	End Class
End Namespace
