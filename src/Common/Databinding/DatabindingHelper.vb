Imports System.ComponentModel
Imports System.Reflection
Imports ZaltaLor.Common.BindingComponents

Namespace Common.Databinding
    ''' <summary> Wrapper class to manage databindings.</summary>
    <LicenseProvider()>
    Partial Public Class DatabindingHelper

        ''' <summary>
        ''' All four properties start as Nothing and must be set before Bind, which needs Component
        ''' to add the binding.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal component As Control, ByVal componentMember As String, ByVal dataSource As Object, ByVal dataMember As String)
            Me.Component = component
            Me.ComponentMember = componentMember
            Me.DataSource = dataSource
            Me.DataMember = dataMember
        End Sub

        ''' <summary> Component instance to be bound </summary>
        Public Property Component() As Control
        ''' <summary> The property name of the component instance</summary>
        Public Property ComponentMember As String

        ''' <summary> The object containing the source property.</summary>
        Public Property DataSource() As Object
        ''' <summary> The property name to be used for the DataSource</summary>
        Public Property DataMember As String

        ''' <summary> Manages a single binding. </summary>
        Public Property SimpleBinding As Windows.Forms.Binding

        ''' <summary> Manage one way binding. </summary>
        Sub Bind()
            ' Remove any earlier binding first, so calling Bind again replaces it rather than
            ' adding a second binding to the same control property, which the DataBindings
            ' collection rejects with an exception.
            Unbind()
            SimpleBinding = CreateDataBinding(ComponentMember, DataSource, DataMember)
            ' Component, ComponentMember, DataSource and DataMember must all be set at this point.
            Component.DataBindings.Add(SimpleBinding)
        End Sub

        ''' <summary> Unbind a property. </summary>
        Sub Unbind()
            ' Does nothing when no binding is held, so Unbind can be called repeatedly.
            Dim wasbound = SimpleBinding IsNot Nothing
            If wasbound Then
                ' A disposed control is skipped, but the binding reference is still cleared, so a
                ' later Bind starts fresh.
                If Not Component.IsDisposed Then Component.DataBindings.Remove(SimpleBinding)
                SimpleBinding = Nothing
            End If
        End Sub

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="component_member">The component property, usually 'text' or 'value'</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Windows.Forms.Control, ByVal component_member As String,
                                                          ByVal data_source As Object,
                                                          ByVal data_member As String) As DatabindingHelper
            Return New DatabindingHelper(component, component_member, data_source, data_member)
        End Function

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Windows.Forms.CheckBox,
                                                          ByVal data_source As INotifyPropertyChanged,
                                                          ByVal data_member As String) As DatabindingHelper
            ' Binds the Checked state, so the data member should hold a value that converts to
            ' Boolean.
            Return New DatabindingHelper(component, "Checked", data_source, data_member)
        End Function

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Common.BindingComponents.StromaTextbox,
                                                          ByVal data_source As INotifyPropertyChanged,
                                                          ByVal data_member As String) As DatabindingHelper
            ' Binds the Text property of the control.
            Return New DatabindingHelper(component, "Text", data_source, data_member)
        End Function

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Windows.Forms.ComboBox,
                                                          ByVal data_source As INotifyPropertyChanged,
                                                          ByVal data_member As String) As DatabindingHelper
            Return New DatabindingHelper(component, "Text", data_source, data_member)
        End Function

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Common.BindingComponents.NumericTextBox,
                                                          ByVal data_source As INotifyPropertyChanged,
                                                          ByVal data_member As String) As DatabindingHelper

            ' Binds the Value property rather than Text.
            Return New DatabindingHelper(component, "Value", data_source, data_member)
        End Function

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Common.BindingComponents.UnitNumericTextbox,
                                                          ByVal data_source As INotifyPropertyChanged,
                                                          ByVal data_member As String) As DatabindingHelper

            Return New DatabindingHelper(component, "Value", data_source, data_member)
        End Function

        ''' <summary> Construct a new databinding helper. </summary>
        ''' <param name="component">The component to be bound</param>
        ''' <param name="data_source">The object to get the data.</param>
        ''' <param name="data_member">The property to be used for the data_source.</param>
        Public Shared Function CreateNewDatabindingHelper(ByVal component As Common.BindingComponents.UnitNumericDisplayTextbox,
                                                          ByVal data_source As INotifyPropertyChanged,
                                                          ByVal data_member As String) As DatabindingHelper

            Return New DatabindingHelper(component, "Value", data_source, data_member)
        End Function

        ''' <summary> Create a binding </summary>
        ''' <param name="property_name">Property name of the binding source</param>
        ''' <param name="data_source">The data source</param>
        ''' <param name="data_member">The data member in the data source (list)</param>
        Public Shared Function CreateDataBinding(ByVal property_name As String, ByVal data_source As Object,
                                                 ByVal data_member As String) As Windows.Forms.Binding
            Dim binding As Binding
            ' The member name is resolved against the data source before the Binding is built, so
            ' an unknown name fails here with an ArgumentException, and a name in the wrong case
            ' is passed on in its declared casing.
            binding = New Binding(property_name, data_source, PropertyExists(data_source, data_member))
            ' Write to the data source on every change of the control property instead of waiting
            ' for validation, so the object stays current while the user types.
            binding.DataSourceUpdateMode = DataSourceUpdateMode.OnPropertyChanged
            CreateDataBinding = binding
        End Function

        ''' <summary> Find out if the item contains property_name </summary>
        ''' <param name="item">The item to search in</param>
        ''' <param name="property_name">The property name to search for</param>
        Public Shared Function PropertyExists(ByVal item As Object, ByVal property_name As String) As String
            Dim properties As PropertyInfo()
            ' Item must not be Nothing. Only public properties of its runtime type are searched.
            properties = item.GetType.GetProperties
            For i = 0 To properties.Length - 1
                With properties(i)
                    ' Case-insensitive match that returns the declared name. If two properties
                    ' differ only in case, whichever GetProperties lists first is used.
                    If String.Compare(.Name, property_name, True) = 0 Then
                        PropertyExists = .Name
                        Exit Function
                    End If
                End With
            Next

            ' Reached only when no public property matches. The message carries both the requested
            ' name and the type name.
            Throw New ArgumentException(String.Format(My.Resources.Languages.PropertyNotFoundIn2, property_name, item.GetType.Name))
        End Function

    End Class

End Namespace
