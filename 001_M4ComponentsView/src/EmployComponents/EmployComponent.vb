' Declares the contracts for employ components and templates. A row component exposes its
' EmployRowView, and each template interface turns a field view or a search-parameter view into a
' WPF DataTemplate.
Imports System.Windows.Markup
Imports M4
Imports M4View
Imports M4View.Client
Imports M4View.Messaging
Imports System.Windows
Imports Xceed.Wpf.Toolkit.Chromes
Imports M4ComponentsView.EmployElements
Imports M4.Exceptions
Imports M4ComponentsView.EmployComponents


Namespace EmployComponents
Public Interface IEmployRowComponent
    Inherits IViewComponent
    Property View As EmployElements.EmployRowView
End Interface
Public Interface IEmployFieldTemplate
    Function GetDataTemplate(ByVal view As EmployElements.EmployFieldView) As DataTemplate
End Interface
Public Interface ISearchFieldTemplate
    Function GetDataTemplate(ByVal view As EmployElements.SearchParameterView) As DataTemplate
End Interface
End Namespace
