' Extension methods that treat a collection of CustomVariable as a table keyed by name, where
' names match case-insensitively under the invariant culture. Add rejects a name already present
' and any name that CustomVariable.IsVariableValid refuses. Contains and GetVariableValue look
' entries up with the same matching, so "Path" and "PATH" count as one name.
Imports System.Runtime.CompilerServices

Public Module CustomVariableExtensions

	<Extension()>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Function IsVariableValid(variable As CustomVariable) As Boolean
		Return CustomVariable.IsVariableValid(variable.Name)
	End Function

	<Extension()>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Function Contains(ByVal variableList As ICollection(Of CustomVariable), variable As String) As Boolean
		Return variableList.Any(Function(item) StringComparer.InvariantCultureIgnoreCase.Equals(item.Name, variable))
	End Function

	<Extension()>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Sub Add(ByVal variableList As ICollection(Of CustomVariable), variableName As String, variableValue As String)
		' The duplicate check runs before validation, so a name that is both taken and invalid is
		' reported as existing.
		If variableList.Any(Function(item) StringComparer.InvariantCultureIgnoreCase.Equals(item.Name, variableName)) Then Throw New Exception($"{variableName} exists in variable list")
		Dim myVariable As CustomVariable = New CustomVariable(variableName, variableValue)
		If Not IsVariableValid(myVariable) Then Throw New Exception($"{variableName} is a invalid variable")
		variableList.Add(myVariable)
	End Sub

	<Extension()>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Sub Add(ByVal variableList As ICollection(Of CustomVariable), variable As CustomVariable)
		' Only the name and value are copied, so a new CustomVariable is stored rather than the
		' passed instance.
		Add(variableList, variable.Name, variable.Value)
	End Sub

	<Extension()>
	<System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
	Public Function GetVariableValue(ByVal variableList As ICollection(Of CustomVariable), variable As String) As String
		' A missing name yields an empty string, which callers cannot tell apart from a variable
		' whose value is empty.
		If Not Contains(variableList, variable) Then Return ""
		' This comparison matches the one in Contains, so First always finds the entry confirmed
		' above.
		Dim myVariable As CustomVariable = variableList.Where(Function(item) String.Equals(item.Name, variable, StringComparison.InvariantCultureIgnoreCase)).First
		Return myVariable.Value
	End Function
End Module
