Imports System.Workflow.ComponentModel
Imports System.ComponentModel
Imports System.Collections.Specialized

''' <summary>
''' Workflow activity that copies up to four name/value pairs into the TagData of the running
''' workflow.
''' </summary>
<Serializable()> _
Public Class Property2TagData
    Inherits System.Workflow.ComponentModel.Activity

#Region " Dependency Properties "

    ''' <summary>
    ''' Each registration binds a property name to this class, so the wrapper properties below keep
    ''' their strings in the activity's dependency-property storage rather than in fields. Each
    ''' registered name matches the wrapper property of the same name.
    ''' </summary>
    Public Shared Name1Property As DependencyProperty = DependencyProperty.Register("Name1", GetType(System.String), GetType(Property2TagData))
    Public Shared Name2Property As DependencyProperty = DependencyProperty.Register("Name2", GetType(System.String), GetType(Property2TagData))
    Public Shared Name3Property As DependencyProperty = DependencyProperty.Register("Name3", GetType(System.String), GetType(Property2TagData))
    Public Shared Name4Property As DependencyProperty = DependencyProperty.Register("Name4", GetType(System.String), GetType(Property2TagData))
    ''' <summary>
    ''' Value registrations pair one to one with the Name registrations, since Execute reads NameN
    ''' with ValueN. Adding a fifth pair needs both registrations, both wrappers and another block
    ''' in Execute.
    ''' </summary>
    Public Shared Value1Property As DependencyProperty = DependencyProperty.Register("Value1", GetType(System.String), GetType(Property2TagData))
    Public Shared Value2Property As DependencyProperty = DependencyProperty.Register("Value2", GetType(System.String), GetType(Property2TagData))
    Public Shared Value3Property As DependencyProperty = DependencyProperty.Register("Value3", GetType(System.String), GetType(Property2TagData))
    Public Shared Value4Property As DependencyProperty = DependencyProperty.Register("Value4", GetType(System.String), GetType(Property2TagData))

#End Region

#Region " Properties "

    ''' <summary>
    ''' These attributes show the property in the designer's property grid under one category and
    ''' keep it in the serialized workflow. That is how the pair contents are set before the
    ''' workflow runs.
    ''' </summary>
    <Category("Property2TagData"), _
    DisplayName("Value1"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Value1() As System.String
        Get
            ' No default value is registered, so CStr on a value that was never set yields
            ' Nothing, not an empty string. This lets Execute tell an unset Value apart from an
            ' empty one.
            Return CStr(GetValue(Property2TagData.Value1Property))
        End Get
        Set(ByVal value As System.String)
            ' The setter stores the string as given, including Nothing or "", with no trimming or
            ' checks. Any filtering happens only in Execute.
            SetValue(Property2TagData.Value1Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Value2"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Value2() As System.String
        Get
            Return CStr(GetValue(Property2TagData.Value2Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Value2Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Value3"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Value3() As System.String
        Get
            Return CStr(GetValue(Property2TagData.Value3Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Value3Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Value4"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Value4() As System.String
        Get
            Return CStr(GetValue(Property2TagData.Value4Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Value4Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Name1"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Name1() As System.String
        Get
            ' A name made only of spaces is not equal to String.Empty, so Execute uses it as a key
            ' unchanged.
            Return CStr(GetValue(Property2TagData.Name1Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Name1Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Name2"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Name2() As System.String
        Get
            Return CStr(GetValue(Property2TagData.Name2Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Name2Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Name3"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Name3() As System.String
        Get
            Return CStr(GetValue(Property2TagData.Name3Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Name3Property, value)
        End Set
    End Property

    <Category("Property2TagData"), _
    DisplayName("Name4"), _
    Browsable(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)> _
    Public Property Name4() As System.String
        Get
            Return CStr(GetValue(Property2TagData.Name4Property))
        End Get
        Set(ByVal value As System.String)
            SetValue(Property2TagData.Name4Property, value)
        End Set
    End Property


#End Region

    ''' <summary>
    ''' WorkflowHelper supplies the workflow activity for this context. The configured pairs are
    ''' then written into its TagData in the order 1 to 4, and the base call decides the status
    ''' returned.
    ''' </summary>
    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        ' When the workflow does not implement IBaseWorkflowActivity, no pair is written.
        Dim currentActivity As System.Workflow.ComponentModel.Activity = WorkflowHelper.GetWorkflowFromContext(executionContext)

        ' TypeOf is False for Nothing, so a null result from the helper takes the same no-write
        ' path instead of throwing.
        If TypeOf currentActivity Is IBaseWorkflowActivity Then

            ' This cast cannot fail, because the TypeOf test above has already passed.
            Dim ibase As IBaseWorkflowActivity = CType(currentActivity, IBaseWorkflowActivity)

            'Tagdata initialisieren
            If ibase.TagData Is Nothing Then ibase.TagData = New NameValueCollection

            ' A null or empty name skips the pair, because VB treats Nothing as equal to
            ' String.Empty. A null value is stored as "" so the key still exists, and an empty
            ' value is stored as it is.
            If Name1 <> String.Empty AndAlso Value1 IsNot Nothing Then

                ' Setting by name replaces any existing value for that key, and
                ' NameValueCollection keys ignore case by default. Pairs are written in order, so
                ' if Name1 and Name3 are "Status" and "STATUS", Value3 is what remains.
                ibase.TagData(Name1) = Value1

            ElseIf Name1 <> String.Empty AndAlso Value1 Is Nothing Then

                ' For example, Name1 "Customer" with Value1 unset gives TagData("Customer") = "".
                ' This replaces any earlier value for that key rather than leaving it as it was.
                ibase.TagData(Name1) = ""

            End If

            ' Each block applies the same rules as pair 1 and runs even when an earlier pair was
            ' skipped. An empty Name2 does not stop Name3 or Name4 from being written.
            If Name2 <> String.Empty AndAlso Value2 IsNot Nothing Then

                ibase.TagData(Name2) = Value2

            ElseIf Name2 <> String.Empty AndAlso Value2 Is Nothing Then

                ibase.TagData(Name2) = ""

            End If

            If Name3 <> String.Empty AndAlso Value3 IsNot Nothing Then

                ' Name3 and Value3 are read through the dependency-property getters each time they
                ' are named, so every test and write sees the value set on the activity.
                ibase.TagData(Name3) = Value3

            ElseIf Name3 <> String.Empty AndAlso Value3 Is Nothing Then

                ibase.TagData(Name3) = ""

            End If

            If Name4 <> String.Empty AndAlso Value4 IsNot Nothing Then

                ' Pair 4 is written last, so on any case-insensitive key clash with an earlier
                ' pair, its value remains.
                ibase.TagData(Name4) = Value4

            ElseIf Name4 <> String.Empty AndAlso Value4 Is Nothing Then

                ' Nothing is ever removed from TagData here. Keys already present stay, and when
                ' all four names are empty, the only possible change is the new empty collection
                ' made above.
                ibase.TagData(Name4) = ""

            End If

        End If

        ' For a plain Activity the base Execute returns Closed, so the activity finishes in one
        ' step.
        Return MyBase.Execute(executionContext)

    End Function

End Class
