' Stand-in for the maker's framework: M4.Tools, M4.Types, M4.Exceptions and the Xceed attribute.
Imports System.Globalization
Imports System.IO

Namespace M4.Tools

  ''' <summary>
  ''' English texts from the key=text file Resources.txt shipped in this assembly.
  ''' </summary>
  Public Class Resources
    Private Shared _Texts As Dictionary(Of String, String)

    Public Shared Property ImplementationType As Type

    Private Shared ReadOnly Property Texts As Dictionary(Of String, String)
      Get
        If _Texts Is Nothing Then
          Dim loaded As New Dictionary(Of String, String)
          Using reader As New StreamReader(GetType(Resources).Assembly.GetManifestResourceStream("M4.Resources.txt"))
            Do While reader.Peek >= 0
              Dim line As String = reader.ReadLine()
              Dim separator As Integer = line.IndexOf("="c)
              If separator > 0 Then loaded(line.Substring(0, separator).Trim) = line.Substring(separator + 1).Trim
            Loop
          End Using
          _Texts = loaded
        End If
        Return _Texts
      End Get
    End Property

    Public Shared Function GetString(ByVal key As String) As String
      Dim text As String = Nothing
      If Texts.TryGetValue(key, text) Then Return text
      Return "[" & key & "]"
    End Function

    Public Shared Function GetString(ByVal key As String, ByVal placeholder As String, ByVal value As String) As String
      Return GetString(key).Replace(placeholder, value)
    End Function

    Public Shared Function GetString(ByVal key As String, ByVal replacements As Dictionary(Of String, String)) As String
      Dim text As String = GetString(key)
      For Each replacement In replacements
        text = text.Replace(replacement.Key, replacement.Value)
      Next
      Return text
    End Function
  End Class

  Public Class StringFunctions
    ''' <summary>
    ''' The base name followed by the lowest index from 1 on that gives a name not yet in use.
    ''' </summary>
    Public Shared Function GetIndexedName(ByVal baseName As String, ByVal existingNames As List(Of String)) As String
      Dim index As Integer = 1
      Do While existingNames.Contains(baseName & index)
        index += 1
      Loop
      Return baseName & index
    End Function
  End Class

  Public Class DateTimeFunctions
    Public Shared Function ToNullableDate(ByVal value As Object) As Date?
      If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
      If TypeOf value Is Date Then Return CDate(value)
      Dim result As Date
      If Date.TryParse(value.ToString, CultureInfo.CurrentCulture, DateTimeStyles.None, result) Then Return result
      Return Nothing
    End Function

    ''' <summary>
    ''' True when the values differ; Nothing against a value counts as different.
    ''' </summary>
    Public Shared Function ValuesAreDifferent(ByVal value1 As Object, ByVal value2 As Object) As Boolean
      Return Not Object.Equals(value1, value2)
    End Function
  End Class

End Namespace

Namespace M4.Types
  Public Enum ThreeStateType
    Null
    Yes
    No
  End Enum
End Namespace

Namespace M4.Exceptions
  Public Enum ExceptionSeverity
    Information
    Warning
    [Error]
  End Enum

  Public Class StandardException
    Inherits Exception

    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub

    Public Property Severity As ExceptionSeverity = ExceptionSeverity.Warning
  End Class
End Namespace

Namespace Xceed.Wpf.Toolkit.PropertyGrid.Attributes
  ''' <summary>
  ''' Marks a property that a property grid shows as an expandable object.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property)>
  Public Class ExpandableObjectAttribute
    Inherits Attribute
  End Class
End Namespace
