' Converts between the live Common.Core.Rock model and RockDP, a flat package of plain properties
' suited to serialization. GetDataPackage copies a rock's text, numeric and flag fields into a new
' package and replaces each of its three annotated data sets with a save object.
' LoadFromDataPackage reverses this: it rebuilds the data sets from those save objects, copies the
' fields back, and then has Rock update its calculations. The shared constructor checks a license
' before any member of the type can be used.
Imports System.Runtime.CompilerServices

Namespace Serialization
    ''' <summary>
    ''' Rock Data Package
    ''' </summary>
    <Global.System.ComponentModel.LicenseProvider(GetType(j.gg))> _
    Public Class RockDP

        Shared Sub New()
            ' This runs once before RockDP is first used, including its shared functions.
            ' LicenseManager.Validate throws a LicenseException when no valid license is granted,
            ' so every packaging and loading call then fails.
            Global.System.ComponentModel.LicenseManager.Validate(GetType(RockDP))
        End Sub

        Public Property Name As String
        Public Property RockType As String
        Public Property DataSource As String
        Public Property Comments As String

        ''' <summary>
        ''' These numeric and flag properties mirror the Rock members of the same name. They are
        ''' copied one to one in both directions, with no conversion or range checking here.
        ''' </summary>
        Public Property StaticTensileStrength As Double
        Public Property StaticCompressiveStrength As Double
        Public Property InsituBlockSize As Double
        Public Property RMR As Double
        Public Property RQD As Double
        Public Property JRC As Double
        Public Property InsituBlockSizeVariance As Double
        Public Property AttenuationYIntercept As Double
        Public Property AttenuationSlope As Double
        Public Property RockAlias As String
        Public Property AttenuationIsPointBlastType As Boolean

        ''' <summary>
        ''' These hold the density, P-wave and S-wave data sets in save-object form rather than the
        ''' data sets themselves, so the package carries only plain data.
        ''' </summary>
        Public Property DensityDataSetTransfer As Common.DataStructures.AnnotatedDataSet.DataSaveClass
        Public Property PWaveVelocityDataSetTransfer As Common.DataStructures.AnnotatedDataSet.DataSaveClass
        Public Property SWaveVelocityDataSetTransfer As Common.DataStructures.AnnotatedDataSet.DataSaveClass

        Public Shared Function GetDataPackage(item As Common.Core.Rock) As RockDP
            Dim dp As RockDP
            ' A Nothing rock gives a Nothing package. Each of the rock's three data sets must be
            ' set, because GetDataSaveObject is called on every one of them.
            If item Is Nothing Then Return Nothing

            dp = New RockDP
            dp.DensityDataSetTransfer = item.DensityDataSet.GetDataSaveObject
            dp.PWaveVelocityDataSetTransfer = item.PWaveVelocityDataSet.GetDataSaveObject
            dp.SWaveVelocityDataSetTransfer = item.SWaveVelocityDataSet.GetDataSaveObject
            With dp
                .Name = item.Name
                .RockType = item.RockType
                .DataSource = item.DataSource
                .Comments = item.Comments

                .StaticTensileStrength = item.StaticTensileStrength
                .StaticCompressiveStrength = item.StaticCompressiveStrength
                .InsituBlockSize = item.InsituBlockSize
                .RMR = item.RMR
                .RQD = item.RQD
                .JRC = item.JRC
                .InsituBlockSizeVariance = item.InsituBlockSizeVariance
                .RockAlias = item.RockAlias
                .AttenuationYIntercept = item.AttenuationYIntercept
                .AttenuationSlope = item.AttenuationSlope
                .AttenuationIsPointBlastType = item.AttenuationIsPointBlastType
            End With
            Return dp

        End Function

        Public Shared Function LoadFromDataPackage(dp As RockDP) As Common.Core.Rock
            Dim nwR As Common.Core.Rock
            Dim DatDens As Common.DataStructures.AnnotatedDataSet
            Dim DatPw As Common.DataStructures.AnnotatedDataSet
            Dim DatSw As Common.DataStructures.AnnotatedDataSet

            ' A Nothing package gives Nothing, not an empty rock.
            If dp Is Nothing Then Return Nothing

            With dp
                nwR = New Common.Core.Rock
                DatDens = Common.DataStructures.AnnotatedDataSet.LoadFromSaveObject(.DensityDataSetTransfer)
                DatPw = Common.DataStructures.AnnotatedDataSet.LoadFromSaveObject(.PWaveVelocityDataSetTransfer)
                DatSw = Common.DataStructures.AnnotatedDataSet.LoadFromSaveObject(.SWaveVelocityDataSetTransfer)

                With nwR
                    .DensityDataSet = DatDens
                    .PWaveVelocityDataSet = DatPw
                    .SWaveVelocityDataSet = DatSw
                    .Name = dp.Name
                    .RockType = dp.RockType
                    .DataSource = dp.DataSource
                    .Comments = dp.Comments

                    .StaticTensileStrength = dp.StaticTensileStrength
                    .StaticCompressiveStrength = dp.StaticCompressiveStrength
                    .InsituBlockSize = dp.InsituBlockSize
                    .RMR = dp.RMR
                    .RQD = dp.RQD
                    .JRC = dp.JRC
                    .InsituBlockSizeVariance = dp.InsituBlockSizeVariance
                    .RockAlias = dp.RockAlias
                    .AttenuationYIntercept = dp.AttenuationYIntercept
                    .AttenuationSlope = dp.AttenuationSlope
                    .AttenuationIsPointBlastType = dp.AttenuationIsPointBlastType
                End With

                ' This is called only after every data set and field has been assigned, so the
                ' recalculation sees the complete restored rock. Moving it earlier would run it
                ' against values still at their defaults.
                Common.Core.Rock.UpdateCalculations(nwR)
                Return nwR
            End With

        End Function


        ''' <summary>
        ''' Each call builds a new array holding the single entry "Rock", so a caller can change the
        ''' array without affecting later results.
        ''' </summary>
        Public Shared Function GetAcceptableTypeNames() As String()

            Dim ar As New List(Of String)
            ar.Add("Rock")

            Return ar.ToArray

        End Function


    End Class


End Namespace
