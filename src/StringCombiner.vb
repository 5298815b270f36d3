' Joins six string inputs with a delimiter into Result and drops the gaps that empty inputs would
' leave. Execute concatenates all six values, trims delimiter characters from both ends, and then
' collapses doubled delimiters until none remain.
Imports System.Workflow.ComponentModel

<Serializable()> Public Class StringCombiner
   Inherits Activity

   Public Shared String1Property As DependencyProperty = DependencyProperty.Register("String1", GetType(String), GetType(StringCombiner), New PropertyMetadata(""))
   Public Shared String2Property As DependencyProperty = DependencyProperty.Register("String2", GetType(String), GetType(StringCombiner), New PropertyMetadata(""))
   Public Shared String3Property As DependencyProperty = DependencyProperty.Register("String3", GetType(String), GetType(StringCombiner), New PropertyMetadata(""))
   Public Shared String4Property As DependencyProperty = DependencyProperty.Register("String4", GetType(String), GetType(StringCombiner), New PropertyMetadata(""))
   Public Shared String5Property As DependencyProperty = DependencyProperty.Register("String5", GetType(String), GetType(StringCombiner), New PropertyMetadata(""))
   Public Shared String6Property As DependencyProperty = DependencyProperty.Register("String6", GetType(String), GetType(StringCombiner), New PropertyMetadata(""))
   ''' <summary>
   ''' Each string input defaults to an empty string and the delimiter defaults to ";", so an unset
   ''' input contributes nothing but its delimiter.
   ''' </summary>
   Public Shared DelimiterProperty As DependencyProperty = DependencyProperty.Register("Delimiter", GetType(String), GetType(StringCombiner), New PropertyMetadata(";"))
   Public Shared ResultProperty As DependencyProperty = DependencyProperty.Register("Result", GetType(String), GetType(StringCombiner))

   Public Property String1() As String
      Get
         Return CType(GetValue(String1Property), String)
      End Get
      Set(ByVal value As String)
         SetValue(String1Property, value)
      End Set
   End Property
   Public Property String2() As String
      Get
         Return CType(GetValue(String2Property), String)
      End Get
      Set(ByVal value As String)
         SetValue(String2Property, value)
      End Set
   End Property
   Public Property String3() As String
      Get
         Return CType(GetValue(String3Property), String)
      End Get
      Set(ByVal value As String)
         SetValue(String3Property, value)
      End Set
   End Property
   Public Property String4() As String
      Get
         Return CType(GetValue(String4Property), String)
      End Get
      Set(ByVal value As String)
         SetValue(String4Property, value)
      End Set
   End Property
   Public Property String5() As String
      Get
         Return CType(GetValue(String5Property), String)
      End Get
      Set(ByVal value As String)
         SetValue(String5Property, value)
      End Set
   End Property
   Public Property String6() As String
      Get
         Return CType(GetValue(String6Property), String)
      End Get
      Set(ByVal value As String)
         SetValue(String6Property, value)
      End Set
   End Property

   Public Property Delimiter() As String
      Get
         Return CType(GetValue(DelimiterProperty), String)
      End Get
      Set(ByVal value As String)
         SetValue(DelimiterProperty, value)
      End Set
   End Property

   Public Property Result() As String
      Get
         Return CType(GetValue(ResultProperty), String)
      End Get
      Set(ByVal value As String)
         SetValue(ResultProperty, value)
      End Set
   End Property

   Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

      ' "&nbsp;" becomes one space. The Delimiter property itself is overwritten, so later
      ' reads see " ".
      If Delimiter = "&nbsp;" Then
         Delimiter = " "
      End If

      ' A delimiter follows every input except the last. With ";" and only String1="a" and
      ' String3="b" set, the raw result is "a;;b;;;".
      Result = String1 & Delimiter & String2 & Delimiter & String3 & Delimiter & String4 & Delimiter & String5 & Delimiter & String6

      ' With an empty delimiter the result is the plain concatenation and no cleanup runs. This
      ' guard also keeps the loop below from running on an empty search string, which IndexOf
      ' would always find at position 0.
      If Delimiter <> String.Empty Then
         ' Trim removes any of the delimiter's individual characters, not the delimiter as a
         ' whole. With ", " as the delimiter, commas and spaces at the outer ends of the inputs
         ' are stripped too. In the example above, "a;;b;;;" becomes "a;;b".
         Result = Result.Trim(Delimiter.ToCharArray)

         ' Replace makes a single pass, so "a;;;b" first becomes "a;;b", and the loop repeats
         ' until no doubled delimiter is left, giving "a;b". Doubled delimiters inside an input
         ' are collapsed as well. Each pass shortens the string, so the loop ends.
         While Result.IndexOf(Delimiter & Delimiter) > -1
            Result = Result.Replace(Delimiter & Delimiter, Delimiter)
         End While
      End If

      Return ActivityExecutionStatus.Closed

   End Function

End Class
