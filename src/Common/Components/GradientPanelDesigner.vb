' Supplies the design-time smart-tag panel for a GradientPanel, and is compiled only when
' NO_LICENSE is 0. The designer builds one action list on first request and keeps it. That action
' list exposes the start color, end color and gradient angle. It reads each value straight from
' the panel and writes it through the panel's property descriptors, so the design host sees the
' change, then refreshes the smart-tag panel. Both classes check their license in a shared
' constructor before any instance exists.
#If NO_LICENSE = 0 Then

Imports System
Imports System.Security
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Windows.Forms.Design
Imports System.Windows.Forms

Namespace Common.Components
<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class GradientPanelDesigner
    Inherits ParentControlDesigner

    ''' <summary>
    ''' Runs once per type, before the first instance is created. LicenseManager.Validate throws
    ''' when no valid license is granted, so the designer cannot be built unlicensed.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(GradientPanelDesigner))
    End Sub

    Public Sub New()
    End Sub

    Private actionList As DesignerActionListCollection
    Public Overrides ReadOnly Property ActionLists As DesignerActionListCollection
        Get
            ' Built lazily on first access and reused afterwards, so every later request returns
            ' the same collection, holding a single action list bound to the designed component.
            If Me.actionList Is Nothing Then
                Me.actionList = New DesignerActionListCollection
                Me.actionList.Add(New GradientPanelActionList(Me.Component))
            End If
            Return Me.actionList
        End Get
    End Property
End Class


<LicenseProvider(GetType(ComponentLicenseProvider))>
Public Class GradientPanelActionList
    Inherits System.ComponentModel.Design.DesignerActionList

    Private gradientPanel As GradientPanel
    Private designerActionUISvc As DesignerActionUIService

    Shared Sub New()
        LicenseManager.Validate(GetType(GradientPanelActionList))
    End Sub

    Public Overrides Function GetSortedActionItems() As System.ComponentModel.Design.DesignerActionItemCollection
        Dim itm As New DesignerActionItemCollection

        ' Each resource string serves both as the member name, which must match a property on this
        ' action list, and as the text shown in the panel. The order of the adds is the order in
        ' which the items appear.
        itm.Add(New DesignerActionPropertyItem(FMResources.GradientPanelStartColor, FMResources.GradientPanelStartColor))
        itm.Add(New DesignerActionPropertyItem(FMResources.GradientPanelEndColor, FMResources.GradientPanelEndColor))

        itm.Add(New DesignerActionPropertyItem(FMResources.GradientPanelGradientAngle, FMResources.GradientPanelGradientAngle))

        Return itm
    End Function

    ''' <summary>
    ''' Looks the name up among the panel's descriptor properties, so the same resource strings must
    ''' also name real properties of the panel, or the setters below throw.
    ''' </summary>
    Private Function GetProperty(property_name As String) As PropertyDescriptor
        Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(Me.gradientPanel)(property_name)
        If prop Is Nothing Then
            Throw New ArgumentException("Unable to find property", property_name)
        End If
        Return prop
    End Function

    Public Sub New(component As IComponent)
        MyBase.New(component)
        Me.gradientPanel = CType(component, GradientPanel)
        ' TryCast yields Nothing instead of throwing when the host does not offer this service.
        Me.designerActionUISvc = TryCast(GetService(GetType(DesignerActionUIService)), DesignerActionUIService)
    End Sub

    Public Property GradientAngle() As Single
        Get
            Return Me.gradientPanel.GradientAngle
        End Get
        Set(value As Single)
            ' Setting through the descriptor, rather than assigning the panel property directly,
            ' lets a design host raise its component-change notifications. The Refresh that
            ' follows redraws the smart-tag panel with the new value; the two color setters below
            ' follow the same pattern.
            GetProperty(FMResources.GradientPanelGradientAngle).SetValue(Me.gradientPanel, value)
            Me.designerActionUISvc.Refresh(Me.Component)
        End Set
    End Property

    Public Property StartColor() As Color
        Get
            Return Me.gradientPanel.StartColor
        End Get
        Set(value As Color)
            GetProperty(FMResources.GradientPanelStartColor).SetValue(Me.gradientPanel, value)
            Me.designerActionUISvc.Refresh(Me.Component)
        End Set
    End Property

    Public Property EndColor() As Color
        Get
            Return Me.gradientPanel.EndColor
        End Get
        Set(value As Color)
            GetProperty(FMResources.GradientPanelEndColor).SetValue(Me.gradientPanel, value)
            Me.designerActionUISvc.Refresh(Me.Component)
        End Set
    End Property
End Class

End Namespace
#End If
