' Wraps a Windows Forms Binding so that a control shows, and writes back, the inverse of a boolean
' member. The constructor only stores the arguments, and the widening conversion builds the real
' Binding when one is assigned.
Imports System.Windows.Forms

Namespace Common.Databinding
    Public Class NegateBinding
        Private _path As String
        Private _data_souirce As Object
        Private _data_member As String

        ''' <summary>
        ''' Takes what a Binding takes: the control property, the data source and its boolean member.
        ''' </summary>
        Public Sub New(path As String, data_source As Object, data_member As String)
            _path = path
            _data_souirce = data_source
            _data_member = data_member
        End Sub

        Public Shared Widening Operator CType(eb As NegateBinding) As Binding
            Dim rtn As Binding
            rtn = New Binding(eb._path, eb._data_souirce, eb._data_member, False, DataSourceUpdateMode.OnPropertyChanged)
            AddHandler rtn.Parse, AddressOf NegateHandler
            AddHandler rtn.Format, AddressOf NegateHandler
            Return rtn
        End Operator

        Private Shared Sub NegateHandler(a As Object, b As ConvertEventArgs)
            ' The same handler serves Format and Parse, so True is shown as False and an unchecked
            ' control stores True.
            b.Value = Not CBool(b.Value)
        End Sub
    End Class
End Namespace
