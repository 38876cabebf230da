' Bundles the inputs of a generic command action and pairs them with the delegate that consumes
' them, so a caller can run the action later against a chosen parent control. InputParameters
' carries one or two items of type T, a new value of type S, a keep-change prompt flag, optional
' display formatting and an optional list of error codes to ignore. ActionInstance stores a
' delegate and one InputParameters object. Its Invoke writes the parent control into that object
' and then calls the delegate with it.
Imports System.Windows.Forms
Imports System.Collections.Generic
Namespace Commands
    ''' <summary>
    ''' Constructors chain from the shortest forms, so any field a chosen overload does not take
    ''' keeps its default. OtherItem is the default of T, the display values are 0 and False, and
    ''' IgnoredErrorCodes stays Nothing unless an overload taking errorCodesToIgnore is used.
    ''' </summary>
    Public Class InputParameters(Of T, S)
        Public ReadOnly Item As T
        Public ReadOnly OtherItem As T
        Public ReadOnly NewValue As S
        Public ReadOnly PromptToKeepChange As Boolean
        Public ReadOnly DisplayUnit As Integer
        Public ReadOnly DisplayDigits As Integer
        Public ReadOnly DisplayTrailingZeros As Boolean

        Public ReadOnly IgnoredErrorCodes As List(Of Integer)
        Public Sub New(ByVal item As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean)
            Me.Item = item
            Me.NewValue = newValue
            Me.PromptToKeepChange = keepChangePrompt
        End Sub

        Public Sub New(ByVal item As T, ByVal otherItem As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean)
            Me.Item = item
            Me.OtherItem = otherItem
            Me.NewValue = newValue
            Me.PromptToKeepChange = keepChangePrompt
        End Sub

        Public Sub New(ByVal item As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean, ByVal displayUnit As Integer, ByVal displayDigits As Integer, ByVal displayTrailingZeros As Boolean)
            Me.New(item, newValue, keepChangePrompt)
            Me.DisplayUnit = displayUnit
            Me.DisplayDigits = displayDigits
            Me.DisplayTrailingZeros = displayTrailingZeros
        End Sub

        Public Sub New(ByVal item As T, ByVal otherItem As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean, ByVal displayUnit As Integer, ByVal displayDigits As Integer, ByVal displayTrailingZeros As Boolean)
            Me.New(item, otherItem, newValue, keepChangePrompt)
            Me.DisplayUnit = displayUnit
            Me.DisplayDigits = displayDigits
            Me.DisplayTrailingZeros = displayTrailingZeros
        End Sub


        Public Sub New(ByVal item As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean, ByVal DisplayUnit As Integer, ByVal displayDigits As Integer, ByVal displayTrailingZeros As Boolean, ByVal errorCodesToIgnore As List(Of Integer))
            Me.New(item, newValue, keepChangePrompt, DisplayUnit, displayDigits, displayTrailingZeros)
            Me.IgnoredErrorCodes = errorCodesToIgnore
            ' A Nothing list is replaced with an empty one, so code reading arguments built by the
            ' overloads that take errorCodesToIgnore can call Contains without a null check.
            If (errorCodesToIgnore Is Nothing) Then
                Me.IgnoredErrorCodes = New List(Of Integer)
            End If
        End Sub

        Public Sub New(ByVal item As T, ByVal otherItem As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean, ByVal displayUnit As Integer, ByVal displayDigits As Integer, ByVal displayTrailingZeros As Boolean, ByVal errorCodesToIgnore As List(Of Integer))
            Me.New(item, otherItem, newValue, keepChangePrompt, displayUnit, displayDigits, displayTrailingZeros)
            Me.IgnoredErrorCodes = errorCodesToIgnore
            If (errorCodesToIgnore Is Nothing) Then
                Me.IgnoredErrorCodes = New List(Of Integer)
            End If
        End Sub

        Public Sub New(ByVal item As T, ByVal otherItem As T, ByVal newValue As S, ByVal keepChangePrompt As Boolean, ByVal errorCodesToIgnore As List(Of Integer))
            Me.New(item, otherItem, newValue, keepChangePrompt)
            Me.IgnoredErrorCodes = errorCodesToIgnore
            If (errorCodesToIgnore Is Nothing) Then
                Me.IgnoredErrorCodes = New List(Of Integer)
            End If
        End Sub

        ''' <summary>
        ''' Not set by any constructor; ActionInstance.Invoke assigns it just before the delegate
        ''' runs, so it holds the parent from the most recent Invoke.
        ''' </summary>
        Public Property ParentControl As Control
    End Class

    Public Delegate Sub ActionDelegate(Of T, S)(args As InputParameters(Of T, S))

    Public Class ActionInstance(Of T, S)
        Implements IActionInvokeParentControl
        Public ReadOnly Action As ActionDelegate(Of T, S)
        Public ReadOnly Arguments As InputParameters(Of T, S)

        Public Sub New(ByVal action As ActionDelegate(Of T, S), ByVal arguments As InputParameters(Of T, S))
            Me.Action = action
            Me.Arguments = arguments
        End Sub

        ''' <summary>
        ''' The same Arguments object is reused on every call, so each Invoke overwrites
        ''' ParentControl before handing the arguments to Action.
        ''' </summary>
        Public Sub Invoke(ByVal parent As Control) Implements IActionInvokeParentControl.Invoke
            Me.Arguments.ParentControl = parent
            Me.Action.Invoke(Me.Arguments)
        End Sub
    End Class
End Namespace
