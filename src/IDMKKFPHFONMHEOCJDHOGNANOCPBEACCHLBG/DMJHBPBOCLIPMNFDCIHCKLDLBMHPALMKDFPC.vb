Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Namespace Global.IDMKKFPHFONMHEOCJDHOGNANOCPBEACCHLBG

    ''' <summary>
    ''' The application licence that AppLicense holds and the engine hands out while it is valid.
    ''' Its type is also the key under which licence data is saved in the licence context.
    ''' </summary>
    Friend Class DMJHBPBOCLIPMNFDCIHCKLDLBMHPALMKDFPC
        Inherits License

        Public Overrides ReadOnly Property LicenseKey As String
            Get
                Return j.gg.gfg
            End Get
        End Property

        Public Overrides Sub Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Result of a licence-server check.
    ''' </summary>
    Friend Enum MIKCGMKIJIDHFNEMLMFNAPELLCPPBKOEOFOJ
        CheckFail
        NoCheckToken
    End Enum

    ''' <summary>
    ''' Engine state shared with AppLicense: the lock, the licence data in force, and the event the
    ''' record timer raises.
    ''' </summary>
    Friend Module HAPAPLKAPEEILJGABKDPGBKDBFCMKLKMPIBB

        Friend ReadOnly gdy As New Object()

        ''' <summary>
        ''' The licence data in force; set only by the engine when it accepts licence data.
        ''' </summary>
        Friend HEGKCDOHFJEHPDODCOGPOBHEDOOPFNNCDNPE As Byte()

        Friend Event NCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAP()

        ''' <summary>
        ''' Raises the record event; False when nobody listens.
        ''' </summary>
        Friend Function RaiseNCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAP() As Boolean
            If NCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAPEvent Is Nothing Then Return False
            RaiseEvent NCNCPABNEMAPCLGHAOHGDLDONCOFCJOMGNAP()
            Return True
        End Function

        ''' <summary>
        ''' Runs the licence engine for a type with the engine's arguments.
        ''' </summary>
        <Extension()>
        Friend Function DeserializeLicense(ByVal context As LicenseContext, ByVal type As Type, ByVal instance As Object, ByVal allowExceptions As Boolean,
                                           ByVal trial As Boolean, ByVal getString As Boolean, ByVal applyKey As Boolean,
                                           ByVal keyString As String, ByVal trialNumber As String, ByVal data As Byte(),
                                           ByVal reserved As Boolean, ByVal tryUpdate As Boolean, ByVal update As Boolean) As License
            Return New j.gg().GetLicense(context, type, instance, allowExceptions, trial, getString, applyKey, keyString, trialNumber, data, reserved, tryUpdate, update)
        End Function

    End Module

End Namespace

Namespace Global.iRing

    Friend Module EAGLFNHPHGHPCCCFGHAKCAGCEBLADGKDGAAECAAKFFAAOHKDJNKEEFIGOEGDGFGMCMOCAAKHIOEPNKJ_

        ''' <summary>
        ''' Hidden string keyed by a table and a name: String.Empty, nothing is decoded.
        ''' </summary>
        Friend Function METHPMGLLOJEFFNIEGLMAOEMMMHBHNLFELAII(ByVal table As String, ByVal name As String) As String
            Return String.Empty
        End Function

    End Module

    Namespace EAGLFNHPHGHPCCCFGHAKCAGCEBLADGKDGAAECAAKFFAAOHKDJNKEEFIGOEGDGFGMCMOCAAKHIOEPNKJ

        Friend Class FOENPJFMAAGMLABAKNFNKIMNPNNNOOMC

            ''' <summary>
            ''' Hidden string by key: String.Empty, nothing is decoded.
            ''' </summary>
            Friend Shared Function Dmb69oh9f7W86aq2(ByVal key As Integer) As String
                Return String.Empty
            End Function

        End Class

    End Namespace

End Namespace

Namespace Global.IMEGMGFIHHCMHENNKGAP

    Friend Class ALGGCAONBADGECGLENLFOJOHAOBFFCMBPMAIC0409

        ''' <summary>
        ''' Hidden table name: String.Empty.
        ''' </summary>
        Friend Shared ReadOnly dJjUb9Uwioh As String = String.Empty

    End Class

End Namespace
