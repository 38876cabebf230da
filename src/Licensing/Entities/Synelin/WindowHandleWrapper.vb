Imports System.Windows.Forms

Namespace Licensing.Entities.Synelin
	Partial Public Class WindowHandleWrapper
		Inherits Control

		Private _windowHandle As IntPtr

		Public Sub New(ByVal windowHandle As IntPtr)
			_windowHandle = windowHandle
		End Sub

		''' <summary>
		'''   Gets the window handle that the wrapper was created for. Shadows the property in <see cref="T:System.Windows.Forms.Control" /> class.
		''' </summary>
		Public Shadows ReadOnly Property Handle() As IntPtr
			Get
				' Shadowing binds by declared type, so a Control-typed reference reads the base
				' handle instead.
				Return _windowHandle
			End Get
		End Property
	End Class
End Namespace
