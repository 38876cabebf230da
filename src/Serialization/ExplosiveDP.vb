Imports System.ComponentModel
Imports System.Drawing
Imports System.Xml.Serialization
Imports ZaltaLor.Common.Core
Imports iRing.Utilities

Namespace Serialization
''' <summary>
''' A data container class used for serialization and deseralization 
''' </summary>
''' <remarks></remarks>
Public Class ExplosiveDP
    ''' <summary>
    ''' The field value of ExplosiveID
    ''' </summary>
    Public Property ExplosiveID As Integer

    Public Property Name As String
    Public Property MiningMethod() As String
    Public Property DataSource() As String
    Public Property Comments() As String
    Public Property FumeClass() As String
    ''' <summary>
    ''' A string that defines an indication of which manufacturer mixture used for this explosive
    ''' </summary>
    Public Property ManufacturerName As String
    Public Property IsWaterResistant() As Boolean
    Public Property UseableLowTemperature() As Double
    Public Property UseableHighTemperature() As Double
    Public Property LoadedDensity() As Double
    ''' <summary>
    ''' Weight strength expressed in percent
    ''' </summary>
    Public Property WeightStrength() As Double
    ''' <summary>
    ''' Bulk strength in cc
    ''' </summary>
    Public Property BulkStrength() As Double
    Public Property CalculateWeightStrength() As Boolean
    Public Property CalculateBulkStrength() As Boolean
    Public Property ThermoChemicalEnergy() As Double
    Public Property IsPrimerRequired As Boolean
    Public Property RequiredPrimerWeight As Double
    ''' <summary>
    ''' No weights (grams) of rock will propagation a detonator sensitivity detonation reaction
    ''' </summary>
    Public Property DetonatorSensitivity() As Double
    ''' <summary>
    ''' Propagation length in meters that a 40 grains (2.59452 grams) of PETN explosives will do in the explosives.
    ''' </summary>
    Public Property CordSensitivity() As Double
    ''' <summary>
    ''' It is a propellant is defined as a bulk product if the deflagration velocity has been tested to be faster than the detonation velocity.
    ''' In this case no blasting cap will used.
    ''' BulkProducts do not usually participate in the VOD testing.
    ''' </summary>
    Public Property IsBulkProduct As Boolean
    Public Property GUID As String
    ''' <summary>
    ''' User may enter little notes about the primer used in this mixture. A comments field for primer
    ''' </summary>
    Public Property PrimerNotes As String
    ''' <summary>
    ''' User defined color of explosives
    ''' </summary>
    Public Property Color() As System.Drawing.Color

    Public Property VODParametersTransfer As VODParametersDP
    Public Property ChargeDiameterTransfers As List(Of ExplosiveChargeDiameter.DataSaveClass)

    ''' <summary>
    ''' Loads the object from the data package object
    ''' </summary>
    ''' <param name="dp"></param>
    ''' <returns></returns>
    Public Shared Function LoadFromDataPackage(dp As ExplosiveDP) As Explosive
        ' A missing package yields Nothing rather than an explosive with default values.
        If dp Is Nothing Then Return Nothing
        Dim explosive = ExplosiveFactory.FromDataPackage(dp)

        Return explosive
    End Function

    ''' <summary>
    ''' Gets the object as a data valueContainer object. This is useful for developing a clean interface and storing and loading of data records.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Public Shared Function GetDataPackage(item As Explosive) As ExplosiveDP
        ' Nothing in gives Nothing out, matching LoadFromDataPackage.
        If item Is Nothing Then Return Nothing

        Dim dp As New ExplosiveDP
        ' A new list is always created, so a package for an explosive with no charge diameters
        ' holds an empty list rather than Nothing. Entries keep the order of item.ChargeDiameters.
        dp.ChargeDiameterTransfers = New List(Of ExplosiveChargeDiameter.DataSaveClass)
        For Each valueContainer As ExplosiveChargeDiameter In item.ChargeDiameters
            dp.ChargeDiameterTransfers.Add(valueContainer.GetDataSaveObject)
        Next
        ' VODParametersTransfer is left as Nothing when the explosive has no VOD parameters, so
        ' code reading a package must allow for a missing value.
        If item.VODParameters IsNot Nothing Then
            dp.VODParametersTransfer = VODParametersDP.GetDataPackage(item.VODParameters)
        End If
        With dp
            ' A property added to this class must also be copied here, or it is saved with its
            ' default value.
            .ExplosiveID = item.ExplosiveID
            .Name = item.Name
            .MiningMethod = item.MiningMethod
            .DataSource = item.DataSource
            .Comments = item.Comments
            .FumeClass = item.FumeClass
            .ManufacturerName = item.ManufacturerName
            .IsWaterResistant = item.IsWaterResistant
            .UseableLowTemperature = item.UseableLowTemperature
            .UseableHighTemperature = item.UseableHighTemperature
            .LoadedDensity = item.LoadedDensity
            .WeightStrength = item.WeightStrength
            .BulkStrength = item.BulkStrength
            .CalculateWeightStrength = item.CalculateWeightStrength
            .CalculateBulkStrength = item.CalculateBulkStrength
            .ThermoChemicalEnergy = item.ThermoChemicalEnergy
            .IsPrimerRequired = item.IsPrimerRequired
            .RequiredPrimerWeight = item.RequiredPrimerWeight
            .DetonatorSensitivity = item.DetonatorSensitivity
            .CordSensitivity = item.CordSensitivity
            .IsBulkProduct = item.IsBulkProduct
            .GUID = item.GUID
            .PrimerNotes = item.PrimerNotes
            ' Color is a structure, so the value is copied and later changes to the explosive's
            ' colour do not reach this package.
            .Color = item.Color
        End With

        Return dp
    End Function

    Public Shared Function GetAcceptableTypeNames() As String()
        ' Only the short class names are returned, without their namespaces, for example
        ' "Explosive" and "ExplosiveDP". Renaming either class changes which names are accepted.
        Return New String() {GetType(Explosive).Name, GetType(ExplosiveDP).Name}
    End Function

End Class
End Namespace
