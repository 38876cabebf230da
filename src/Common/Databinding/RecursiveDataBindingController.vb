Imports ZaltaLor.Common.BindingComponents
Imports System.ComponentModel
Imports System.Reflection

Namespace Common.Databinding

    ''' <summary>
    ''' This class binds the properties of an INotifyPropertyChanged object to controls you specify, and recursively
    ''' binds nested properties (which must themselves be INotifyPropertyChanged) through child controllers.
    ''' 
    ''' Bind the root object to a root controller, then add controls for its properties.
    ''' Use BindingProperty(name) to get a child controller for a nested property and add controls to it.
    ''' </summary>
    <DefaultProperty("BindingProperty")>
    Partial Public Class RecursiveDataBindingController
        Implements IDisposable

        ''' <summary>
        ''' Raised on a child controller before its BoundObject is replaced, so handlers still see
        ''' the previous sub-object.
        ''' </summary>
        Public Event ObjectReassigned(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>
        ''' Handler through which the parent object tells this controller that its property was reassigned.
        ''' </summary>
        Private _parentPropertyChangedHandler As PropertyChangedEventHandler

        ''' <summary>
        ''' We will instantiate or use a controller for each member of the observable object
        ''' which derives from a BindingProperty() call. 
        ''' </summary>
        Protected _childRecursiveBindingControllers As Dictionary(Of String, RecursiveDataBindingController)

        ''' <summary>
        ''' The root object in this level of generality which we will be representing.
        ''' Must be an INotifyPropertyChanged object.
        ''' </summary>
        Protected _boundObject As INotifyPropertyChanged

        Public Property BoundObject() As INotifyPropertyChanged
            Get
                Return Me._boundObject
            End Get
            Set(ByVal value As INotifyPropertyChanged)
                ' The previous object is kept so that child handlers can be detached from it after
                ' the field is overwritten.
                Dim oldValue As INotifyPropertyChanged = Me._boundObject

                Me._boundObject = value

                'update all children.
                For Each dataBind As DataBinding In Me._componentDatabindings
                    dataBind.DataSource = Me._boundObject
                    dataBind.ControlEnabled = (Not Me._boundObject Is Nothing)
                Next

                For Each key As String In Me._childRecursiveBindingControllers.Keys
                    Dim recursiveBindingController As RecursiveDataBindingController = Me._childRecursiveBindingControllers(key)

                    'also change the PropertyChanged event gates.
                    If Not oldValue Is Nothing Then
                        ' Without this, changes on an object no longer loaded would keep
                        ' reassigning the child controller.
                        RemoveHandler oldValue.PropertyChanged, recursiveBindingController._parentPropertyChangedHandler
                    End If

                    If Not value Is Nothing Then
                        AddHandler value.PropertyChanged, recursiveBindingController._parentPropertyChangedHandler
                    End If

                    'Update the children it has down there.
                    Dim currentVal As INotifyPropertyChanged = Me.getBoundObject(key)
                    ' Recursive: a Nothing parent yields a Nothing child, so clearing cascades to
                    ' every nested level.
                    recursiveBindingController.BoundObject = currentVal
                Next
            End Set
        End Property

        ''' <summary>
        ''' The type of the object, for verification of the canBind() commands.
        ''' </summary>
        Protected _boundType As Type

        ''' <summary>
        ''' The set of databindings the controller will be moving.
        ''' </summary>
        Protected _componentDatabindings As List(Of DataBinding)

        Private disposed As Boolean

        ''' <summary>
        ''' A controller for objects of boundType, bound first to boundObject (which may be Nothing).
        ''' </summary>
        Public Sub New(ByVal boundType As Type, ByVal boundObject As INotifyPropertyChanged)
            Me._boundType = boundType
            Me._childRecursiveBindingControllers = New Dictionary(Of String, RecursiveDataBindingController)
            Me._componentDatabindings = New List(Of DataBinding)
            Me.BoundObject = boundObject
        End Sub

        Public Overridable Sub add(ByVal control As Control, ByVal controlProperty As String, ByVal dataProperty As String)
            Me.add(control, controlProperty, dataProperty, False)
        End Sub

        Public Overridable Sub add(ByVal control As Control, ByVal controlProperty As String, ByVal dataProperty As String, ByVal shouldToggleEnabledWhenReassigned As Boolean)
            ' Properties are checked against the declared type rather than the current object, so
            ' controls can be added while no object is loaded.
            Dim dataPropertyNotFound As Boolean = (Me._boundType.GetProperty(dataProperty) Is Nothing)

            'Verify our assumptions on the dataProperty and the controlProperty.
            If dataPropertyNotFound Then
                Throw New ArgumentException(String.Format("Could not bind property {0} to {1}; not a known property of the outer class", _
                    dataProperty, Me._boundType.Name))
            ElseIf Not control.GetType().GetProperty(controlProperty) Is Nothing Then
                Me._componentDatabindings.Add(New DataBinding(control, controlProperty, Me._boundObject, _
                    dataProperty, shouldToggleEnabledWhenReassigned))
            Else
                Throw New ArgumentException(String.Format("Could not bind property {0} to {1}; not a known property of the outer class", _
                    controlProperty, control.GetType().Name))
            End If
        End Sub


        ''' <summary>
        ''' These typed overloads fix the control property and always turn on enable toggling.
        ''' </summary>
        Public Overridable Sub add(ByVal textBox As UnitNumericDisplayTextbox, ByVal propertyName As String)
            Me.add(textBox, "Value", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal textBox As UnitNumericDisplayDelimitedTextbox, ByVal propertyName As String)
            Me.add(textBox, "Text", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal textBox As NumericTextBox, ByVal propertyName As String)
            Me.add(textBox, "Value", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal textBox As StromaTextbox, ByVal propertyName As String)
            Me.add(textBox, "Text", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal comboBox As UnitNumericComboBox, ByVal propertyName As String)
            Me.add(comboBox, "Value", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal checkedGroupBox As CheckedGroupBox, ByVal propertyName As String)
            Me.add(checkedGroupBox, "Checked", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal checkBox As CheckBox, ByVal propertyName As String)
            Me.add(checkBox, "Checked", propertyName, True)
        End Sub
        Public Overridable Sub add(ByVal textBox As IntegerTextBox, ByVal propertyName As String)
            Me.add(textBox, "Text", propertyName, True)
        End Sub

        Private Function getBoundObject(ByVal key As String) As INotifyPropertyChanged
            Dim newValue As INotifyPropertyChanged

            If Me._boundObject Is Nothing Then
                newValue = Nothing
            Else
                ' The key was checked by canBind against the declared type, but it is read from
                ' the runtime object here. A value that is not INotifyPropertyChanged makes
                ' DirectCast throw, while Nothing passes through.
                newValue = DirectCast(Me._boundObject.GetType().GetProperty(key).GetValue(Me._boundObject, Nothing), INotifyPropertyChanged)
            End If


            Return newValue
        End Function

        ''' <summary>
        ''' Extracts the specified data property type from the _boundType, or throws an error if it is invalid.
        ''' </summary>
        Private Function canBind(ByVal dataProperty As String) As Type
            ' A nested property qualifies only if its declared type implements
            ' INotifyPropertyChanged, because the child controller listens for its changes.
            Dim pi As PropertyInfo = Me._boundType.GetProperty(dataProperty)

            If Not pi Is Nothing Then
                If GetType(INotifyPropertyChanged).IsAssignableFrom(pi.PropertyType) Then
                    Return pi.PropertyType
                Else
                    Throw New ArgumentException(String.Format("Tried to bind property with type that is not INotifyPropertyChanged ({0})", dataProperty))
                End If
            Else
                Throw New ArgumentException(String.Format("Could not bind property {0} to {1}; not a known property of the outer class", _
                    dataProperty, Me._boundType.Name))
            End If
        End Function

        Protected Overridable Sub OnObjectReassigned()
            RaiseEvent ObjectReassigned(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Returns a child controller for the property with propertyName
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        Default Public Overridable ReadOnly Property BindingProperty(ByVal propertyName As String) As RecursiveDataBindingController
            Get
                ' The first access creates and caches the child controller, so later calls with
                ' the same name return the same instance.
                If Me._childRecursiveBindingControllers.ContainsKey(propertyName) Then
                    Return Me._childRecursiveBindingControllers(propertyName)
                Else
                    Return Me.addBindingProperty(propertyName)
                End If
            End Get
        End Property

        Public Overridable Function addBindingProperty(ByVal propertyName As String) As RecursiveDataBindingController
            ' Calling this directly twice with the same name throws, because Dictionary.Add
            ' rejects a duplicate key.
            Dim childController As New RecursiveDataBindingController(Me.canBind(propertyName), Me.getBoundObject(propertyName))

            'signify that the child name belongs to the child controller
            Me._childRecursiveBindingControllers.Add(propertyName, childController)

            'raised by the bound object when a property changes
            '(generally, by that property or an ancestor being set to a new value)
            childController._parentPropertyChangedHandler = _
                Sub(s As Object, e As PropertyChangedEventArgs)
                    ' Dispose detaches this handler only when disposing is True, so otherwise the
                    ' flag stops events that arrive after disposal.
                    If Me.disposed Then Return
                    ' The handler is attached to the parent's whole object and sees every property
                    ' change, so it reacts only to the property this child was created for.
                    If Not String.Equals(e.PropertyName, propertyName) Then Return

                    'Object was reassigned; signal, then update the child at the next level of depth
                    childController.OnObjectReassigned()
                    childController.BoundObject = Me.getBoundObject(propertyName)
                End Sub

            ' With no object loaded yet, the BoundObject setter attaches the handler once an
            ' object is assigned.
            If Not Me._boundObject Is Nothing Then
                'set the child binding controller to track the new subobject...
                AddHandler Me._boundObject.PropertyChanged, childController._parentPropertyChangedHandler
            End If

            'return the child controller.
            Return childController
        End Function

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Disposing is idempotent: children and bindings are released once, and disposing
            ' False skips them entirely.
            If Not Me.disposed Then
                If disposing Then
                    For Each childDatabinding As DataBinding In Me._componentDatabindings
                        childDatabinding.unbind()
                    Next

                    For Each childRecursiveBindingController As RecursiveDataBindingController In Me._childRecursiveBindingControllers.Values
                        If Not Me._boundObject Is Nothing Then
                            RemoveHandler Me._boundObject.PropertyChanged, childRecursiveBindingController._parentPropertyChangedHandler
                        End If
                        childRecursiveBindingController.Dispose()
                    Next
                End If
            End If

            ' The flag is set even when disposing is False, so the child handlers stop reacting
            ' either way.
            Me.disposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        ''' <summary>
        ''' A class which binds an INotifyPropertyChanged object's property to a control's.
        ''' </summary>
        Partial Protected Class DataBinding

            ''' <summary>The object being bound.
            ''' </summary>
            Private _dataSource As INotifyPropertyChanged

            ''' <summary>The control being bound.
            ''' </summary>
            Private _controlComponent As Control

            ''' <summary>Name of the object's property to bind to the control's.
            ''' </summary>
            Private _driveObjectProperty As String

            ''' <summary>Name of the control's property to bind to the object's.
            ''' </summary>
            Private _driveControlProperty As String

            ''' <summary>Whether the control is enabled and disabled as the object is assigned and removed.
            ''' </summary>
            Private _controlWithSource As Boolean

            ''' <summary>Corresponding properties.
            ''' </summary>
            Private _controlProperty As PropertyInfo
            Private _sourceProperty As PropertyInfo

            Public Sub New(ByVal control As Control, ByVal controlProperty As String, ByVal dataSource As INotifyPropertyChanged, ByVal dataProperty As String, ByVal controlWithSource As Boolean)
                Me._controlComponent = control
                Me._driveControlProperty = controlProperty
                Me._driveObjectProperty = dataProperty
                Me._controlWithSource = controlWithSource
                Me._controlProperty = control.GetType().GetProperty(controlProperty)
                Me.DataSource = dataSource
            End Sub

            Public WriteOnly Property DataSource() As INotifyPropertyChanged
                Set(ByVal value As INotifyPropertyChanged)
                    ' Handlers on the previous source are removed first, so an old and a new
                    ' object never drive the same control.
                    Me.unbind()
                    Me._dataSource = value

                    ' With no source, controls that toggle are only disabled and keep their last
                    ' value. Other controls are cleared by setting their property to Nothing.
                    If Me._dataSource Is Nothing Then
                        If Me._controlWithSource Then
                            Me.ControlEnabled = False
                        Else
                            Me._controlProperty.SetValue(Me._controlComponent, Nothing, Nothing)
                        End If
                        Return
                    End If

                    ' The source property is resolved once, from the runtime type of the first
                    ' non-null source, and then cached. Later sources must expose the same
                    ' property, and the type check below runs only that first time.
                    If Me._sourceProperty Is Nothing Then
                        Me._sourceProperty = Me._dataSource.GetType().GetProperty(Me._driveObjectProperty)

                        ' The object's property type must be assignable to the control's. For
                        ' example, a String property fits Text, but an Integer property throws
                        ' here.
                        If Not Me._controlProperty.PropertyType.IsAssignableFrom(Me._sourceProperty.PropertyType) Then
                            Throw New Exception(String.Format("Property of type {0} on object of type {1} cannot be assigned to a control property of type {2} on type {3}", _
                                                Me._sourceProperty.PropertyType.ToString(), Me._dataSource.GetType().ToString(), _
                                                Me._controlProperty.PropertyType.ToString(), Me._controlComponent.GetType().ToString()))
                        End If
                    End If

                    'set initial values
                    Me.driveRule_controlObject(Me, New PropertyChangedEventArgs(Me._driveObjectProperty))

                    'control event gates
                    AddHandler Me._controlComponent.Validated, AddressOf Me.driveRule_CheckBox

                    ' A CheckBox writes back on every CheckedChanged, not only when it is
                    ' validated.
                    If TypeOf Me._controlComponent Is CheckBox Then
                        AddHandler DirectCast(Me._controlComponent, CheckBox).CheckedChanged, AddressOf Me.driveRule_CheckBox
                    End If

                    ' Controls that raise PropertyChanged themselves push each change of the bound
                    ' control property at once.
                    If TypeOf Me._controlComponent Is INotifyPropertyChanged Then
                        AddHandler DirectCast(Me._controlComponent, INotifyPropertyChanged).PropertyChanged, AddressOf Me.driveRule_setObject
                    End If

                    'attach to the object
                    AddHandler Me._dataSource.PropertyChanged, AddressOf Me.driveRule_controlObject
                    ' The control is enabled only after the initial value and all handlers are in
                    ' place.
                    Me.ControlEnabled = True
                End Set
            End Property

            ''' <summary>Performs the assignment of values from the control to the object
            ''' when that control is modified.
            ''' </summary>
            Private Sub driveRule_setObject(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
                Dim stuffByGUIHasChanged As Boolean
                Dim newProp As Object

                ' Only a change of the bound control property is written back, and other
                ' notifications from the control are ignored.
                stuffByGUIHasChanged = (e.PropertyName = Me._driveControlProperty)

                If stuffByGUIHasChanged AndAlso Me._sourceProperty.CanWrite Then
                    'Then we're changing the value of the datasource
                    newProp = Me._controlProperty.GetValue(Me._controlComponent, Nothing)
                    Me._sourceProperty.SetValue(Me._dataSource, newProp, Nothing)
                End If
            End Sub

            ''' <summary>Performs the assignment of values from the object to the control,
            '''  when objects change.
            ''' </summary>
            Private Sub driveRule_controlObject(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
                Dim objectHasChanged As Boolean
                Dim newValue As Object

                ' Only the bound object property updates the control.
                objectHasChanged = (e.PropertyName = Me._driveObjectProperty)

                If objectHasChanged Then
                    'perform an assignment
                    newValue = Me._sourceProperty.GetValue(Me._dataSource, Nothing)
                    Me._controlProperty.SetValue(Me._controlComponent, newValue, Nothing)
                End If
            End Sub

            ''' <summary>Performs the assignment of values from the control to the object
            ''' when the control is validated or checked, for controls that do not define PropertyChanged.
            ''' </summary>
            Private Sub driveRule_CheckBox(ByVal sender As Object, ByVal e As EventArgs)
                Dim newPropVal As Object = Me._controlProperty.GetValue(Me._controlComponent, Nothing)

                ' Read-only source properties are skipped, so validating a control bound to one
                ' does not throw.
                If Me._sourceProperty.CanWrite Then
                    'Then we're changing the value of the datasource
                    Me._sourceProperty.SetValue(Me._dataSource, newPropVal, Nothing)
                End If
            End Sub

            Public WriteOnly Property ControlEnabled() As Boolean
                Set(ByVal value As Boolean)
                    ' Controls added without toggling are never enabled or disabled by the
                    ' controller.
                    If Me._controlWithSource Then
                        Me._controlComponent.Enabled = value
                    End If
                End Set
            End Property

            ''' <summary>Turn off bind update pipeline.
            ''' </summary>
            Public Sub unbind()
                ' Handlers are attached only while a source is set. A repeated call removes
                ' handlers that are already gone, which .NET ignores.
                If Not Me._dataSource Is Nothing Then
                    RemoveHandler Me._controlComponent.Validated, AddressOf Me.driveRule_CheckBox

                    If TypeOf Me._controlComponent Is CheckBox Then
                        RemoveHandler DirectCast(Me._controlComponent, CheckBox).CheckedChanged, AddressOf Me.driveRule_CheckBox
                    End If

                    RemoveHandler Me._dataSource.PropertyChanged, AddressOf Me.driveRule_controlObject

                    If TypeOf Me._controlComponent Is INotifyPropertyChanged Then
                        RemoveHandler DirectCast(Me._controlComponent, INotifyPropertyChanged).PropertyChanged, AddressOf Me.driveRule_setObject
                    End If
                End If
            End Sub

        End Class
    End Class
End Namespace
