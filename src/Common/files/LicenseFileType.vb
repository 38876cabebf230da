Imports System.ComponentModel

Namespace Common.files
''' <summary>
''' Holds the licence type of a user; the nested enumeration lists every kind ZaltaLor can process.
''' </summary>
Public Class LicenseFileType
    ''' <summary>
    ''' Describes the types of licence files able to be processed by ZaltaLor
    ''' </summary>
    Public Enum LicenseType
        ''' <summary>
        ''' Each member has an explicit number, so inserting or reordering members keeps existing
        ''' values unchanged.
        ''' </summary>
        <Description("None")>
        None = 0
        <Description("Developer")>
        Developer = 1
        <Description("i")>
        Aegis = 2
        <Description("d")>
        SyneLin = 3
        <Description("k")>
        Maptek = 4
        <Description("r")>
        MineRP = 5
        <Description("u")>
        Dongle = 6
        <Description("cbd")>
        CannotBeDetermined = 7
        <Description("Debug")>
        Debug = 8
    End Enum

    Public Property UserLicenseType() As LicenseType

    Public Sub New(ByVal userLicenseType As LicenseType)
        Me.UserLicenseType = userLicenseType
    End Sub
End Class
End Namespace
