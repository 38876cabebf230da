' Converts an AngularConverter into a flat package of auto-properties and back again.
' GetDataPackage copies each field of an existing converter into a new package, and
' LoadFromDataPackage copies the same fields back into a new AngularConverter. The two field lists
' must stay in step: a property added to one and not the other is silently dropped in that
' direction. GetAcceptableTypeNames supplies the type names this package answers to. No state is
' shared between calls; each method builds a fresh object.
Imports ZaltaLor.Common.Classes

Namespace Serialization
Public Class AngularConverterDP


    ''' <summary>
    ''' Fills a new package from item one property at a time and leaves item unchanged. Item must
    ''' not be Nothing, because its members are read without a check.
    ''' </summary>
    Public Shared Function GetDataPackage(ByVal item As AngularConverter) As AngularConverterDP
        Dim dp As AngularConverterDP

        dp = New AngularConverterDP
        dp.Id = item.Id
        dp.NorthAxisPostfix = item.NorthAxisPostfix
        dp.SouthAxisPostfix = item.SouthAxisPostfix
        dp.EastAxisPostfix = item.EastAxisPostfix
        dp.WestAxisPostfix = item.WestAxisPostfix
        dp.WestAxisPrefix = item.WestAxisPrefix
        dp.EastAxisPrefix = item.EastAxisPrefix
        dp.NorthAxisPrefix = item.NorthAxisPrefix
        dp.SouthAxisPrefix = item.SouthAxisPrefix
        dp.WestAxisValue = item.WestAxisValue
        dp.EastAxisValue = item.EastAxisValue
        dp.NorthAxisValue = item.NorthAxisValue
        dp.SouthAxisValue = item.SouthAxisValue
        dp.Quadrant1Value = item.Quadrant1Value
        dp.Quadrant2Value = item.Quadrant2Value
        dp.Quadrant3Value = item.Quadrant3Value
        dp.Quadrant4Value = item.Quadrant4Value
        dp.Quadrant4Prefix = item.Quadrant4Prefix
        dp.Quadrant3Prefix = item.Quadrant3Prefix
        dp.Quadrant2Prefix = item.Quadrant2Prefix
        dp.Quadrant1Prefix = item.Quadrant1Prefix
        dp.Quadrant1Postfix = item.Quadrant1Postfix
        dp.Quadrant2Postfix = item.Quadrant2Postfix
        dp.Quadrant3Postfix = item.Quadrant3Postfix
        dp.Quadrant4Postfix = item.Quadrant4Postfix
        dp.FileName = item.FileName

        Return dp
    End Function

    ''' <summary>
    ''' A missing package gives Nothing rather than an error, so callers must handle a null result.
    ''' Otherwise a new AngularConverter is created and every stored property is copied back,
    ''' including Id and FileName.
    ''' </summary>
    Public Shared Function LoadFromDataPackage(ByVal dp As AngularConverterDP) As AngularConverter
        Dim item As AngularConverter
        If dp Is Nothing Then
            Return Nothing
        End If
        item = New AngularConverter
        item.Id = dp.Id
        item.NorthAxisPostfix = dp.NorthAxisPostfix
        item.SouthAxisPostfix = dp.SouthAxisPostfix
        item.EastAxisPostfix = dp.EastAxisPostfix
        item.WestAxisPostfix = dp.WestAxisPostfix
        item.WestAxisPrefix = dp.WestAxisPrefix
        item.EastAxisPrefix = dp.EastAxisPrefix
        item.NorthAxisPrefix = dp.NorthAxisPrefix
        item.SouthAxisPrefix = dp.SouthAxisPrefix
        item.WestAxisValue = dp.WestAxisValue
        item.EastAxisValue = dp.EastAxisValue
        item.NorthAxisValue = dp.NorthAxisValue
        item.SouthAxisValue = dp.SouthAxisValue
        item.Quadrant1Value = dp.Quadrant1Value
        item.Quadrant2Value = dp.Quadrant2Value
        item.Quadrant3Value = dp.Quadrant3Value
        item.Quadrant4Value = dp.Quadrant4Value
        item.Quadrant4Prefix = dp.Quadrant4Prefix
        item.Quadrant3Prefix = dp.Quadrant3Prefix
        item.Quadrant2Prefix = dp.Quadrant2Prefix
        item.Quadrant1Prefix = dp.Quadrant1Prefix
        item.Quadrant1Postfix = dp.Quadrant1Postfix
        item.Quadrant2Postfix = dp.Quadrant2Postfix
        item.Quadrant3Postfix = dp.Quadrant3Postfix
        item.Quadrant4Postfix = dp.Quadrant4Postfix
        item.FileName = dp.FileName

        Return item
    End Function

    ''' <summary>
    ''' Returns the bare class name and its namespace-qualified form. A new array is built on each
    ''' call, so a caller may change it without affecting later calls.
    ''' </summary>
    Public Shared Function GetAcceptableTypeNames() As String()
        Return New String() {"AngularConverter", "ZaltaLor.Common.Classes.AngularConverter"}

    End Function

    ''' <summary>
    ''' String properties left unset stay Nothing, and Double properties default to 0, so a partly
    ''' filled package loads as a converter with those defaults.
    ''' </summary>
    Public Property Id() As String
    Public Property NorthAxisPostfix() As String
    Public Property SouthAxisPostfix() As String
    Public Property EastAxisPostfix() As String
    Public Property WestAxisPostfix() As String
    Public Property WestAxisPrefix() As String
    Public Property EastAxisPrefix() As String
    Public Property NorthAxisPrefix() As String
    Public Property SouthAxisPrefix() As String

    ''' <summary>
    ''' The four axis values are plain Doubles with no range checks in either copy direction.
    ''' </summary>
    Public Property WestAxisValue() As Double
    Public Property EastAxisValue() As Double
    Public Property NorthAxisValue() As Double
    Public Property SouthAxisValue() As Double

    ''' <summary>
    ''' The quadrant values are copied as is, so whatever one side holds reaches the other
    ''' unchanged.
    ''' </summary>
    Public Property Quadrant1Value() As Double
    Public Property Quadrant2Value() As Double
    Public Property Quadrant3Value() As Double
    Public Property Quadrant4Value() As Double

    Public Property Quadrant4Prefix() As String
    Public Property Quadrant3Prefix() As String
    Public Property Quadrant2Prefix() As String
    Public Property Quadrant1Prefix() As String


    Public Property Quadrant1Postfix() As String
    Public Property Quadrant2Postfix() As String
    Public Property Quadrant3Postfix() As String
    Public Property Quadrant4Postfix() As String

    ''' <summary>
    ''' FileName is carried through both copy methods like the other properties.
    ''' </summary>
    Public Property FileName() As String
End Class
End Namespace
