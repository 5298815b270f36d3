' Builds a 14-digit date string (yyyyMMddHHmmss) for a workflow from text inputs, shifts it by
' offsets and offers it in several output forms. Execute only maps a quarter onto Month and Day
' when Month is not a valid month number, then marks the activity as run. All date work happens
' each time an output property is read. FullDate14 is the core: it builds a date from Year through
' Secound, falls back to FullX14DateIn, applies Day and the offsets, and every other output
' derives from it. Until Execute has run, the outputs report fourteen zeros or an empty string.
#Region " Directives "

Imports System.ComponentModel
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Serialization
Imports TORTERIO.BLL
#End Region

<Serializable()>
Public Class DateBuilder
    Inherits Activity

#Region " Datum Eingabe "




    ''' <summary>
    ''' Each default is a new String instance built from a char array rather than an interned
    ''' literal, so the getters can tell by reference whether the value is still the default. A
    ''' value set later with the same text is a different instance and is kept as given, so
    ''' assigning Year to itself pins the current year. The text is fixed when the type loads, but
    ''' the getters never return it.
    ''' </summary>
    Private Shared ReadOnly s_YearDefault As String = New String(Now.Year.ToString().ToCharArray())
    Private Shared ReadOnly s_MonthDefault As String = New String(Now.Month.ToString().ToCharArray())
    Private Shared ReadOnly s_DayDefault As String = New String(Now.Day.ToString().ToCharArray())

    ''' <summary>
    ''' While the property is not set, the getter returns the current year each time it is
    ''' read.
    ''' </summary>
    Public Shared YearProperty As DependencyProperty = DependencyProperty.Register("Year", GetType(String), GetType(DateBuilder), New PropertyMetadata(s_YearDefault))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Jahr"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Year() As String
        Get
            Dim stored As Object = MyBase.GetValue(YearProperty)
            If Object.ReferenceEquals(stored, s_YearDefault) Then Return Now.Year.ToString()
            Return CType(stored, String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(YearProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same reference-default scheme as Year. While unset, it reads as today's month
    ''' without a leading zero, e.g. "3" in March, and FullDate14 pads it.
    ''' </summary>
    Public Shared MonthProperty As DependencyProperty = DependencyProperty.Register("Month", GetType(String), GetType(DateBuilder), New PropertyMetadata(s_MonthDefault))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Monat"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Month() As String
        Get
            Dim stored As Object = MyBase.GetValue(MonthProperty)
            If Object.ReferenceEquals(stored, s_MonthDefault) Then Return Now.Month.ToString()
            Return CType(stored, String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(MonthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered without a default, so it reads as Nothing until set, and Execute then finds no
    ''' number and leaves Month and Day alone.
    ''' </summary>
    Public Shared QuartalProperty As DependencyProperty = DependencyProperty.Register("Quartal", GetType(String), GetType(DateBuilder))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Quartal"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Quartal() As String
        Get
            Return CType(MyBase.GetValue(QuartalProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(QuartalProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Day defaults to today's day, read afresh while it is not set. It also overrides
    ''' the day of FullX14DateIn and of "Now", so clear it to keep their own day.
    ''' </summary>
    Public Shared DayProperty As DependencyProperty = DependencyProperty.Register("Day", GetType(String), GetType(DateBuilder), New PropertyMetadata(s_DayDefault))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Tag"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Day() As String
        Get
            Dim stored As Object = MyBase.GetValue(DayProperty)
            If Object.ReferenceEquals(stored, s_DayDefault) Then Return Now.Day.ToString()
            Return CType(stored, String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(DayProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Hour, Minute and Secound default to "0" and enter FullDate14 only when Year has four
    ''' characters; the "Now" and FullX14DateIn paths keep their own time of day.
    ''' </summary>
    Public Shared HourProperty As DependencyProperty = DependencyProperty.Register("Hour", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Stunden"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Hour() As String
        Get
            Return CType(MyBase.GetValue(HourProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(HourProperty, value)
        End Set
    End Property

    Public Shared MinuteProperty As DependencyProperty = DependencyProperty.Register("Minute", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Minuten"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Minute() As String
        Get
            Return CType(MyBase.GetValue(MinuteProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(MinuteProperty, value)
        End Set
    End Property

    Public Shared SecoundProperty As DependencyProperty = DependencyProperty.Register("Secound", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Eingabe"), DisplayName("Sekunden"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property Secound() As String
        Get
            Return CType(MyBase.GetValue(SecoundProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(SecoundProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' FullDate14 parses this only when the string built from Year through Secound yields no date,
    ''' e.g. when Year is neither four characters long nor "Now".
    ''' </summary>
    Public Shared FullX14DateInProperty As DependencyProperty = DependencyProperty.Register("FullX14DateIn", GetType(String), GetType(DateBuilder), New PropertyMetadata(String.Empty))
    <Description("FullX14DateIn"), CategoryAttribute("FullX14DateIn Category"), Browsable(True), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FullX14DateIn() As String
        Get
            Return CStr(MyBase.GetValue(FullX14DateInProperty))
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(FullX14DateInProperty, value)
        End Set
    End Property

#End Region

#Region " Datum Rechnung "

    ''' <summary>
    ''' Each offset is text parsed as an Int32 when FullDate14 is read; text that does not parse,
    ''' including an empty string, skips that step instead of failing.
    ''' </summary>
    Public Shared AddMinutesProperty As DependencyProperty = DependencyProperty.Register("AddMinutes", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Rechnung"), DisplayName("Minuten addieren"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property AddMinutes() As String
        Get
            Return CType(MyBase.GetValue(AddMinutesProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AddMinutesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Besides a plain number, this accepts a working-day count with the suffix "WT", e.g. "3WT",
    ''' which FullDate14 applies by stepping over Saturdays and Sundays.
    ''' </summary>
    Public Shared AddDaysProperty As DependencyProperty = DependencyProperty.Register("AddDays", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Rechnung"), DisplayName("Tage addieren"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property AddDays() As String
        Get
            Return CType(MyBase.GetValue(AddDaysProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AddDaysProperty, value)
        End Set
    End Property

    Public Shared AddWeeksProperty As DependencyProperty = DependencyProperty.Register("AddWeeks", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Rechnung"), DisplayName("Wochen addieren"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property AddWeeks() As String
        Get
            Return CType(MyBase.GetValue(AddWeeksProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AddWeeksProperty, value)
        End Set
    End Property

    Public Shared AddMonthsProperty As DependencyProperty = DependencyProperty.Register("AddMonths", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Rechnung"), DisplayName("Monate addieren"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property AddMonths() As String
        Get
            Return CType(MyBase.GetValue(AddMonthsProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AddMonthsProperty, value)
        End Set
    End Property

    Public Shared AddYearsProperty As DependencyProperty = DependencyProperty.Register("AddYears", GetType(String), GetType(DateBuilder), New PropertyMetadata("0"))
    <CategoryAttribute("Datum Rechnung"), DisplayName("Jahre addieren"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property AddYears() As String
        Get
            Return CType(MyBase.GetValue(AddYearsProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(AddYearsProperty, value)
        End Set
    End Property

#End Region

#Region " Datum Ausgabe "

    Public Shared FullDate14Property As DependencyProperty = DependencyProperty.Register("FullDate14", GetType(String), GetType(DateBuilder))
    <CategoryAttribute("Datum Ausgabe"), DisplayName("Volles Datum (JJJJMMTTHHmmss)"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FullDate14() As String
        Get
            ' m_Initialized is set only by Execute, so reads before the activity runs give the
            ' zero sentinel without building a date.
            If m_Initialized Then
                Dim tmpString As String = ""
                ' The date is built from its parts only if Year has exactly four characters. Each
                ' part is left-padded to two digits, and longer text keeps its last two, so "3"
                ' becomes "03" and "123" becomes "23". Year "2024", Month "3", Day "5" and the "0"
                ' defaults give "20240305000000". With Day empty, the string stops after the
                ' month.
                If Year <> String.Empty AndAlso Year.Length = 4 Then
                    tmpString = Year
                    If Month <> String.Empty Then
                        tmpString &= Right("00" & Month, 2)
                        If Day <> String.Empty Then
                            tmpString &= Right("00" & Day, 2)
                            tmpString &= Right("00" & Hour, 2)
                            tmpString &= Right("00" & Minute, 2)
                            tmpString &= Right("00" & Secound, 2)
                        End If
                    End If
                ElseIf Year = "Now" Then
                    ' The literal "Now" takes the current date and time, and the Day check below
                    ' can still move it to another day of the same month.
                    tmpString = FMCommon.ToX14Date(Now)
                End If

                ' If the built string gives no date, FullX14DateIn is tried next. Only when both
                ' fail does the getter return the fourteen-zero sentinel, the same value as before
                ' Execute.
                Dim tmpDate As DateTime? = FMTerminLayer.FromX14Date(tmpString)
                If Not tmpDate.HasValue Then tmpDate = FMTerminLayer.FromX14Date(FullX14DateIn)
                If Not tmpDate.HasValue Then
                    Return "00000000000000"
                End If
                Dim ausgabeDate As DateTime = tmpDate.Value

                Dim intDay As Integer
                ' Day replaces the day of month only if it parses and fits the month of the parsed
                ' date. With a date in April, Day "31" is ignored while "30" applies. Hour, minute
                ' and second are carried over.
                If Day <> String.Empty AndAlso Int32.TryParse(Day, intDay) AndAlso intDay > 0 AndAlso intDay <= DateTime.DaysInMonth(ausgabeDate.Year, ausgabeDate.Month) Then
                    ausgabeDate = New DateTime(ausgabeDate.Year, ausgabeDate.Month, intDay, ausgabeDate.Hour, ausgabeDate.Minute, ausgabeDate.Second)
                End If

                ' The offsets apply in a fixed order: minutes, days or working days, months,
                ' weeks, years. Order matters because AddMonths clamps to the last day of the
                ' target month. From 30 January 2023, one day and then one month gives 31 January
                ' and then 28 February; months first would give 28 February and then 1 March.
                Dim tmpInt As Integer = 0
                If Int32.TryParse(AddMinutes, tmpInt) Then ausgabeDate = ausgabeDate.AddMinutes(tmpInt)
                If Int32.TryParse(AddDays, tmpInt) Then
                    ausgabeDate = ausgabeDate.AddDays(tmpInt)
                ElseIf AddDays.Contains("WT") Then
                    ' A "WT" count steps one calendar day at a time and skips past any Saturday or
                    ' Sunday it lands on. So "1WT" from a Friday and "2WT" from a Thursday both
                    ' land on Monday. A count of zero or below runs the loop zero times and leaves
                    ' the date unchanged.
                    If Int32.TryParse(AddDays.Replace("WT", ""), tmpInt) Then
                        Dim tmpAdd As Integer = tmpInt
                        For i As Integer = 1 To tmpAdd
                            ausgabeDate = ausgabeDate.AddDays(1)
                            Do While ausgabeDate.DayOfWeek = DayOfWeek.Saturday Or ausgabeDate.DayOfWeek = DayOfWeek.Sunday
                                ausgabeDate = ausgabeDate.AddDays(1)
                            Loop
                        Next
                    End If
                End If
                If Int32.TryParse(AddMonths, tmpInt) Then ausgabeDate = ausgabeDate.AddMonths(tmpInt)
                If Int32.TryParse(AddWeeks, tmpInt) Then ausgabeDate = ausgabeDate.AddDays(tmpInt * 7)
                If Int32.TryParse(AddYears, tmpInt) Then ausgabeDate = ausgabeDate.AddYears(tmpInt)
                Return ausgabeDate.ToString("yyyyMMddHHmmss")
            Else
                Return "00000000000000"
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Shared FullDate14NulledProperty As DependencyProperty = DependencyProperty.Register("FullDate14Nulled", GetType(String), GetType(DateBuilder))
    <CategoryAttribute("Datum Ausgabe"), DisplayName("Volles Datum mit nullen (JJJJMMTT000000)"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FullDate14Nulled() As String
        Get
            ' This keeps the date digits and zeroes the time, so "20240305143000" becomes
            ' "20240305000000".
            Return Left(FullDate14, 8) & "000000"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Shared FullDate8Property As DependencyProperty = DependencyProperty.Register("FullDate8", GetType(String), GetType(DateBuilder))
    <CategoryAttribute("Datum Ausgabe"), DisplayName("Volles Datum (JJJJMMTT)"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FullDate8() As String
        Get
            Return Left(FullDate14, 8)
        End Get
        Set(ByVal value As String)

        End Set
    End Property


    Public Shared FormattedDateProperty As DependencyProperty = DependencyProperty.Register("FormattedDate", GetType(String), GetType(DateBuilder))
    <CategoryAttribute("Datum Ausgabe"), DisplayName("Formatiertes Datum"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FormattedDate() As String
        Get
            ' The zero sentinel yields an empty string instead of being formatted. FullDate14 is
            ' recomputed on each of its reads here.
            If FullDate14 <> "00000000000000" AndAlso FullDate14 <> String.Empty Then
                ' FMCommon.FromX14Date turns the digits back into a DateTime, which is formatted
                ' with FormatDate. With the default "dd.MM.yyyy", 5 March 2024 reads "05.03.2024".
                Return FMCommon.FromX14Date(FullDate14).ToString(FormatDate)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    <CategoryAttribute("Datum Ausgabe"), DisplayName("1.1. des Ausgeabejahres"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FullDateFirstOfYear() As String
        Get
            If FullDate14 <> "00000000000000" AndAlso FullDate14 <> String.Empty Then
                Dim ausgabeDate As DateTime = FMCommon.FromX14Date(FullDate14)

                ' Only the year is kept, so any output date in 2024 yields 1 January 2024, shown
                ' as "01.01.2024" with the default format.
                Dim firstOfYear As DateTime = New DateTime(ausgabeDate.Year, 1, 1)

                Return firstOfYear.ToString(FormatDate)
            Else
                Return ""
            End If
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    ''' <summary>
    ''' This is a .NET date format string used only by FormattedDate and FullDateFirstOfYear. The
    ''' digit outputs always use yyyyMMddHHmmss or derive from it.
    ''' </summary>
    Public Shared FormatDateProperty As DependencyProperty = DependencyProperty.Register("FormatDate", GetType(String), GetType(DateBuilder), New PropertyMetadata("dd.MM.yyyy"))
    <CategoryAttribute("Datum Ausgabe"), DisplayName("Format für Datum"), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible)>
    Public Property FormatDate() As String
        Get
            Return CType(MyBase.GetValue(FormatDateProperty), String)
        End Get
        Set(ByVal value As String)
            MyBase.SetValue(FormatDateProperty, value)
        End Set
    End Property


#End Region

    Private m_Initialized As Boolean = False

    ''' <summary>
    ''' nimmt ein x14Datum und erzeugt daraus verschiedene Ausgabeformate
    ''' </summary>
    Protected Overrides Function Execute(executionContext As ActivityExecutionContext) As ActivityExecutionStatus

        ' Month is compared numerically, and text that is no number counts as outside 1..12.
        ' Because Month defaults to the current month, the quarter takes effect only when Month
        ' is set outside 1..12, e.g. "0" or "".
        Dim dblMonth As Double
        Dim dblQuartal As Double
        If Not Double.TryParse(Month, dblMonth) OrElse dblMonth < 1 OrElse dblMonth > 12 Then
            If Double.TryParse(Quartal, dblQuartal) AndAlso dblQuartal > 0 AndAlso dblQuartal < 5 Then
                ' Select Case compares the original text, so a value such as "2.0" passes the
                ' numeric range check above but matches no case and changes nothing. Each quarter
                ' sets Month and Day to its last day, e.g. "2" gives 30 June, which FullDate14
                ' then builds for the year in Year.
                Select Case Quartal
                    Case "1"
                        Month = "3"
                        Day = "31"
                    Case "2"
                        Month = "6"
                        Day = "30"
                    Case "3"
                        Month = "9"
                        Day = "30"
                    Case "4"
                        Month = "12"
                        Day = "31"
                End Select
            End If
        End If

        ' No date is computed here. The flag lets the output getters build dates on later reads,
        ' using any Month and Day set above.
        m_Initialized = True
        Return ActivityExecutionStatus.Closed

    End Function


End Class
