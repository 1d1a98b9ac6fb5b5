' A folder node of the component view tree that only forwards its parent and an optional
' tree-exclusion flag to EmployComponentView.
Imports M4View
Imports M4View.Client

Namespace EmployElements
	Public Class EmployFolderView
		Inherits EmployComponentView

		Public Sub New(ByVal parent As EmployComponentView)
			MyBase.New(parent)
		End Sub
		Public Sub New(ByVal parent As EmployComponentView, ByVal excludeFromTree As Boolean)
			MyBase.New(parent, excludeFromTree)
		End Sub

	End Class
End Namespace
