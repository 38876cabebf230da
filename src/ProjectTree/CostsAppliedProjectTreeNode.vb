' Fixed, selectable tree entry labelled "Costs Per Meter" with no status. It always reports that
' it may be deleted, and its two Delete overloads are Overridable.
Imports DevComponents.DotNetBar
Imports System.ComponentModel

Namespace ProjectTree
    <LicenseProvider(GetType(ZaltaLorLicenseProvider))>
  Public Class CostsAppliedProjectTreeNode
    Inherits AbstractProjectTreeNode
    Implements IDeleteable

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property Status() As AbstractProjectTreeNode.StatusTypes
      Get
        Return StatusTypes.NoStatus
      End Get
    End Property

    Public Overrides ReadOnly Property Text() As String
      Get
        Return "Costs Per Meter"
      End Get
    End Property

    Public Overrides ReadOnly Property AllowSelect As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property AllowDelete As Boolean Implements IDeleteable.AllowDelete
      Get
        Return True
      End Get
    End Property

    Public Overridable Sub Delete() Implements IDeleteable.Delete

    End Sub

    Public Overridable Sub Delete(ByVal confirm_delete As Boolean) Implements IDeleteable.Delete

    End Sub

    ''' <summary>
    ''' Runs once before first use. LicenseManager.Validate resolves the provider from the class
    ''' attribute and throws when no valid license is granted, so later uses fail during type
    ''' initialization.
    ''' </summary>
    Shared Sub New()
      LicenseManager.Validate(GetType(CostsAppliedProjectTreeNode))
    End Sub
  End Class
End Namespace
