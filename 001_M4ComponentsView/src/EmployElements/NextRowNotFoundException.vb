Imports M4
Imports M4.Exceptions
Namespace EmployElements
	''' <summary>
	''' A NextRowNotFoundException is a StandardException.
	''' Throwing a NextRowNotFoundException in code provided by the template builder will stop the execution of the corresponding M4 command and display this exception's Message.
	''' </summary>
	Public Class NextRowNotFoundException
		Inherits StandardException

		''' <summary>
		''' The message always comes from the "ExprNextRowNotFoundInResultView" resource; no
		''' constructor takes custom text.
		''' </summary>
		Public Sub New()
			MyBase.New(StandardMessage)
		End Sub

		Public Shared ReadOnly Property StandardMessage As String
			Get
				Return Tools.Resources.GetString("ExprNextRowNotFoundInResultView")
			End Get
		End Property

	End Class
End Namespace
