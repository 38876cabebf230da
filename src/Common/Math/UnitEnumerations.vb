' Declares the general unit-system enum, tagging each member with a localizable description key
' and the enum with a matching type converter.
Imports System.ComponentModel

Namespace Common.Math

  Public Module UnitEnumerations

    <TypeConverter(GetType(LocalizableEnumDescriptionTypeConverter))>
    Public Enum GeneralUnitType
      <LocalizableDescription("str_Metric")> Metric
      <LocalizableDescription("str_Imperial")> Imperial
      <LocalizableDescription("str_Project")> Project
    End Enum

  End Module

End Namespace
