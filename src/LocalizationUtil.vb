Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design

Imports System.Resources
Imports System.Reflection
Imports System.Windows.Forms

<System.ComponentModel.LicenseProvider(GetType(j.gg))> Public Class LocalizableCollectionEditor
    Inherits CollectionEditor

    Public Sub New(ByVal type As System.Type)
        MyBase.New(type)
    End Sub

    ''' <remarks>提供 Enum Type 的值; 可為英文、各國語言代碼、或數字</remarks>
    Protected Overrides Function GetDisplayText(ByVal value As Object) As String
        Dim s As String
        Dim valueAsEnum As System.Enum
        Dim valueIsEnum As Boolean = TypeOf (value) Is System.Enum
        If valueIsEnum Then
            valueAsEnum = DirectCast(value, System.Enum)
            ' Index 0 uses the first LocalizableDescriptionAttribute on the enum member.
            s = LocalizableDescriptionAttribute.GetEnumDescription(valueAsEnum, 0)
        Else
            s = MyBase.GetDisplayText(value)
        End If
        Return s
    End Function

    Protected Overrides Function CreateCollectionForm() As System.ComponentModel.Design.CollectionEditor.CollectionForm
        Dim baseForm As CollectionEditor.CollectionForm = MyBase.CreateCollectionForm()
        ' The item type's localized description fills the resource format's placeholder;
        ' without an attribute, the full type name is used.
        baseForm.Text = String.Format(SR.str_0CollectionEditor, LocalizableDescriptionAttribute.GetTypeDescription(CollectionItemType))
        ApplyLayoutImprovement(baseForm)
        Return baseForm
    End Function

    ''' <summary>Apply a layout design to improve the laziness programmer's work </summary>
    ''' <param name="ctrl"></param>
    Private Sub ApplyLayoutImprovement(ByVal ctrl As Control)
        Dim propGrid As PropertyGrid = TryCast(ctrl, PropertyGrid)

        If propGrid IsNot Nothing Then
            ' Shows the description pane, where LocalizableDescriptionAttribute texts appear.
            propGrid.HelpVisible = True
        End If

        For Each ctl As Control In ctrl.Controls
            ' Depth-first, so buttons, toolbars and labels nested at any depth are also
            ' translated.
            ApplyLayoutImprovement(ctl) ' possibly recursive

            Dim btn As Button = TryCast(ctl, Button)
            If btn IsNot Nothing Then
                ' Only exact English captions are replaced; any other caption is left
                ' unchanged.
                If btn.Text = "Add" Then btn.Text = SR.str_Add
                If btn.Text = "Remove" Then btn.Text = SR.str_Remove
                If btn.Text = "OK" Then btn.Text = SR.str_OK
                If btn.Text = "Cancel" Then btn.Text = SR.str_Cancel
            End If

            Dim toolbar As ToolStrip = TryCast(ctl, ToolStrip)
            If toolbar IsNot Nothing Then
                For Each obj As Object In toolbar.Items
                    Dim tsb As ToolStripButton = TryCast(obj, ToolStripButton)
                    If tsb IsNot Nothing Then
                        ' Only ToolStripButton items are checked; other toolbar item kinds
                        ' keep their text.
                        If tsb.Text = "Categorized" Then
                            tsb.Text = SR.str_Categorized
                        End If
                        If tsb.Text = "Alphabetical" Then
                            tsb.Text = SR.str_Alphabetical
                        End If
                        If tsb.Text = "Property Pages" Then
                            tsb.Text = SR.str_Property_Pages
                        End If
                    End If
                Next
            End If

            Dim label As Label = TryCast(ctl, Label)
            If label IsNot Nothing Then
                ' Only a label whose text equals this resource string is replaced by the item
                ' type's description.
                If label.Text = SR.collectionItemTypeLabelText Then
                    label.Text = LocalizableDescriptionAttribute.GetTypeDescription(CollectionItemType)
                End If
            End If


        Next
    End Sub

    Shared Sub New()
        ' Runs once per AppDomain, before first use of the type. If Validate throws, the type
        ' initializer fails and every later use of the type throws
        ' TypeInitializationException.
        LicenseManager.Validate(GetType(LocalizableCollectionEditor))
    End Sub

End Class ' end of class CollectionEditor

#Region "LocalizableDescriptionAttribute"
''' <summary>Summary description for LocalizableDescriptionAttribute.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(j.gg))> <AttributeUsageAttribute(AttributeTargets.All, AllowMultiple:=True)> Public Class LocalizableDescriptionAttribute
    Inherits DescriptionAttribute

    Private _description As String

    Public Sub New(description As String)
        _description = description
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            If ResourceManager Is Nothing Then
                ' This returns an empty string, not Nothing, so callers that test IsNot
                ' Nothing show the empty text instead of falling back to the name.
                Return String.Empty
            Else
                ' A key missing from the resources yields Nothing, which callers treat as no
                ' description.
                Return ResourceManager.GetString(_description)
            End If
        End Get
    End Property

    Protected Overridable ReadOnly Property ResourceManager As ResourceManager
        Get
            Return SR.ResourceManager
        End Get
    End Property


    ''' <summary>Returns the attribute string of one certain enum object</summary>
    ''' <param name="EnumConstant">[depend on Enum type] If you would like to know which enumeration encapsulated in a attributeString, it is your fault to choose a correct enumTypeDescription. </param>
    ''' <returns>A (leaf-code) attributeString </returns>
    ''' <remarks>
    ''' <para>System.Attribute.GetCustomAttributes Method (MemberInfo, Type, Boolean) .NET Framework Class Library </para>
    ''' http://msdn.microsoft.com/en-us/library/0wt2cxsf.aspx </remarks>
    Public Shared Function GetEnumDescription(ByVal EnumConstant As [Enum],
       Optional ByVal indexDescription As Integer = 0) As String

        ' A value with no named member has no matching field. For example, an undefined value
        ' 5 gives ToString "5" and GetField("5") is Nothing, so the ToString text is returned.
        Dim fieldInfo As FieldInfo = EnumConstant.[GetType]().GetField(EnumConstant.ToString())

        Dim DescriptionAttributes As LocalizableDescriptionAttribute()

        If fieldInfo Is Nothing Then

            Return EnumConstant.ToString()
        Else
            DescriptionAttributes = DirectCast(fieldInfo.GetCustomAttributes(GetType(LocalizableDescriptionAttribute), False), LocalizableDescriptionAttribute())

        End If

        Dim isDescAvailable As Boolean
        ' AndAlso stops before indexing when the index is past the end, so a missing attribute
        ' falls back to the member name.
        isDescAvailable = DescriptionAttributes.Length > indexDescription AndAlso
            DescriptionAttributes(indexDescription).Description IsNot Nothing

        If isDescAvailable Then
            Return DescriptionAttributes(indexDescription).Description
        Else
            Return EnumConstant.ToString()
        End If

    End Function

    ''' <summary>eg. TopRcol </summary>
    ''' <param name="description"></param>
    ''' <returns></returns>
    Public Shared Function GetEnumeration(ByVal description As String, ByVal enumtype As System.Type) As System.Enum
        Dim isEnumeration As Boolean = enumtype.IsEnum
        If Not isEnumeration Then
            ' Rejects a non-enum type up front with a message from the resources.
            Throw New ArgumentException(SR.ArgumentExceptionTypeIsNotEnum)
        End If

        Dim enumArrayValue As Array = System.[Enum].GetValues(enumtype)

        Dim enumObject As System.Enum

        Dim enumDescription As String

        ' Linear search in GetValues order; when two values share a description, the first one
        ' wins.
        For Each enumValueAsObject As Object In enumArrayValue
            enumObject = DirectCast(enumValueAsObject, System.Enum)
            enumDescription = GetEnumDescription(enumObject, indexDescription:=0) ' Localization needs an Index!
            If enumDescription = description Then
                Return enumObject
            End If
        Next
        Try
            Return DirectCast(System.[Enum].Parse(enumtype, description), System.Enum)
        Catch ex As ArgumentException
        Catch ex As OverflowException
        End Try
        ' No match gives Nothing rather than an exception, so ConvertFrom and ConvertTo can
        ' return Nothing for unknown text.
        Return Nothing
    End Function

    Public Shared Function GetEnumerationList(ByVal enumtype As System.Type) As List(Of String)
        Dim isEnumeration As Boolean = enumtype.IsEnum
        If Not isEnumeration Then
            Throw New ArgumentException(SR.ArgumentExceptionTypeIsNotEnum)
        End If

        Dim list As New List(Of String)
        Dim enumArrayValue As Array = System.[Enum].GetValues(enumtype)

        Dim enumObject As System.Enum

        For Each EnumValue As Object In enumArrayValue
            enumObject = DirectCast(EnumValue, System.Enum)
            ' One entry per value from GetValues, so aliases sharing a value each add an
            ' entry.
            list.Add(GetEnumDescription(enumObject, 0))
        Next

        Return list
    End Function

    ''' <summary> Returns the description of a .NET class </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    Public Shared Function GetTypeDescription(ByVal type As Type) As String

        Dim descAttributes As LocalizableDescriptionAttribute() = _
            DirectCast(
            type.GetCustomAttributes(GetType(LocalizableDescriptionAttribute), False),
            LocalizableDescriptionAttribute()
            )

        Dim typeDescription As String
        Dim isDescAvailable As Boolean
        isDescAvailable = If(descAttributes.Length > 0, descAttributes(0).Description IsNot Nothing, False)

        If isDescAvailable Then
            typeDescription = descAttributes(0).Description
        Else
            ' Otherwise return the actual title
            typeDescription = type.ToString()
        End If

        Return typeDescription
    End Function


    Shared Sub New()
        ' The static GetEnumDescription, GetEnumeration and GetTypeDescription helpers also
        ' trigger this check on their first call, not only attribute instances.
        LicenseManager.Validate(GetType(LocalizableDescriptionAttribute))
    End Sub

End Class

#End Region

''' <summary>
''' Class LocalizableDisplayName.
''' </summary>
<System.ComponentModel.LicenseProvider(GetType(j.gg))> Public Class LocalizableDisplayName
    Inherits DisplayNameAttribute
    Private _name As String

    Public Sub New(name As String)
        _name = name
    End Sub

    Protected Overridable ReadOnly Property ResourceManager As ResourceManager
        Get
            Return SR.ResourceManager
        End Get
    End Property

    Public Overrides ReadOnly Property DisplayName As String
        Get
            Dim resource As String = ResourceManager.GetString(_name)

            ' Falls back to the raw key when the resource is missing or empty.
            Return If(String.IsNullOrEmpty(resource), _name, resource)
        End Get
    End Property

    Shared Sub New()
        ' Validated once, on first use of this attribute type.
        LicenseManager.Validate(GetType(LocalizableDisplayName))
    End Sub
End Class ' end of class LocalizableDisplayName

#Region "LocalizableEnumTypeConverter"
<System.ComponentModel.LicenseProvider(GetType(j.gg))> Public Class LocalizableEnumDescriptionTypeConverter
    Inherits EnumConverter

    ''' <summary>Initializes a new instance of the EnumConverter class using the 
    ''' specified type.</summary>
    ''' <remarks>Enum類型的值，主要繫絆在實現了 System.ComponentModel.DescriptionAttribute, override property Decription: as String </remarks>
    ''' <param name="type">An Enum Type.</param>
    ''' <exception cref="System.ArgumentException">The type parameter is not an Enum type.</exception>
    Public Sub New(ByVal type As Type)
        MyBase.New(type)
    End Sub

    ''' <summary><para>Determines whether the object can be converted from the specified data type using
    '''     the specified context (Composite Format Model).
    '''</para></summary>
    ''' <param name="sourceType">A Type that represents the type you want to convert from. Such as Type of TopRcol(INTEGER).</param>
    ''' <returns><para>true if the TypeConverter can perform the conversionl; otherwise, false.</para></returns>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        ' Strings are always accepted; other source types are delegated to the converter
        ' registered for Enum.
        Return sourceType Is GetType(String) OrElse
            TypeDescriptor.GetConverter(GetType([Enum])).CanConvertFrom(context, sourceType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Dim isString As Boolean = TypeOf (value) Is String

        If isString Then
            ' Try to get string value Else try convert -> Numeric Value
            Return LocalizableDescriptionAttribute.GetEnumeration(DirectCast(value, String), Me.EnumType)

        ElseIf TypeOf (value) Is [Enum] Then
            ' An Enum input returns its description string, not an Enum value.
            Return LocalizableDescriptionAttribute.GetEnumDescription(DirectCast(value, [Enum]), 0)

        Else
            Return MyBase.ConvertFrom(context, culture, value)
        End If
    End Function

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
        Dim condA = Not (value Is Nothing) AndAlso TypeOf (value) Is [Enum] AndAlso destinationType Is GetType(String)
        If condA Then
            Return LocalizableDescriptionAttribute.GetEnumDescription(DirectCast(value, [Enum]), 0)
        End If


        ' The reverse direction, from a description string to the enum value, goes through the
        ' same lookup as ConvertFrom.
        If (TypeOf (value) Is String AndAlso (destinationType Is Me.EnumType)) Then
            Return LocalizableDescriptionAttribute.GetEnumeration(DirectCast(value, String), EnumType)
        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Shared Sub New()
        ' Validated once, when the converter type is first touched.
        LicenseManager.Validate(GetType(LocalizableEnumDescriptionTypeConverter))
    End Sub
End Class ' end of class LocalizableEnumTypeConverter
#End Region

Namespace RingGeneration
    <System.ComponentModel.LicenseProvider(GetType(j.gg))> Public Class ViolatePrimingException
        Inherits System.Exception
        Public Sub New()

        End Sub
        Shared Sub New()
            ' Throwing this exception type first requires a valid license; a failed check surfaces
            ' as TypeInitializationException instead.
            LicenseManager.Validate(GetType(ViolatePrimingException))
        End Sub
    End Class
End Namespace
