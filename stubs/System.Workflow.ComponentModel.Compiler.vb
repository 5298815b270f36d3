' Stand-in for Windows Workflow Foundation 3 (System.Workflow.ComponentModel.Compiler): validators
' and validation errors. The runtime stand-in runs them when a workflow is created.
Imports System.Collections.ObjectModel

Namespace System.Workflow.ComponentModel.Compiler

    Public Enum ValidationOption
        None
        [Optional]
        Required
    End Enum

    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public NotInheritable Class ValidationOptionAttribute
        Inherits Attribute
        Private ReadOnly m_Option As ValidationOption

        Public Sub New(validationOption As ValidationOption)
            m_Option = validationOption
        End Sub

        Public ReadOnly Property ValidationOption As ValidationOption
            Get
                Return m_Option
            End Get
        End Property
    End Class

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True, Inherited:=True)>
    Public NotInheritable Class ActivityValidatorAttribute
        Inherits Attribute
        Private ReadOnly m_Type As Type

        Public Sub New(validatorType As Type)
            m_Type = validatorType
        End Sub

        Public ReadOnly Property ValidatorTypeName As String
            Get
                Return m_Type.AssemblyQualifiedName
            End Get
        End Property

        Friend ReadOnly Property ValidatorType As Type
            Get
                Return m_Type
            End Get
        End Property
    End Class

    Public Class ValidationError
        Private ReadOnly m_Text As String
        Private ReadOnly m_Number As Integer
        Private ReadOnly m_IsWarning As Boolean

        Public Sub New(errorText As String, errorNumber As Integer)
            Me.New(errorText, errorNumber, False)
        End Sub

        Public Sub New(errorText As String, errorNumber As Integer, isWarning As Boolean)
            m_Text = errorText
            m_Number = errorNumber
            m_IsWarning = isWarning
        End Sub

        Public ReadOnly Property ErrorText As String
            Get
                Return m_Text
            End Get
        End Property

        Public ReadOnly Property ErrorNumber As Integer
            Get
                Return m_Number
            End Get
        End Property

        Public ReadOnly Property IsWarning As Boolean
            Get
                Return m_IsWarning
            End Get
        End Property
    End Class

    Public Class ValidationErrorCollection
        Inherits Collection(Of ValidationError)

        Public Sub New()
        End Sub

        Public Sub New(value As IEnumerable(Of ValidationError))
            For Each e In value
                Add(e)
            Next
        End Sub

        Public ReadOnly Property HasErrors As Boolean
            Get
                Return Me.Any(Function(e) Not e.IsWarning)
            End Get
        End Property
    End Class

    Public Class ValidationManager
        Implements IServiceProvider
        Private ReadOnly m_Provider As IServiceProvider

        Public Sub New(serviceProvider As IServiceProvider)
            m_Provider = serviceProvider
        End Sub

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(m_Provider Is Nothing, Nothing, m_Provider.GetService(serviceType))
        End Function

        ''' <summary>The validators named on the type and its base types; ActivityValidator if none.</summary>
        Public Function GetValidators(type As Type) As Validator()
            Dim named = type.GetCustomAttributes(GetType(ActivityValidatorAttribute), True).Cast(Of ActivityValidatorAttribute)()
            If Not named.Any() Then Return New Validator() {New ActivityValidator()}
            Return named.Select(Function(a) DirectCast(Activator.CreateInstance(a.ValidatorType), Validator)).ToArray()
        End Function
    End Class

    Public Class Validator
        Public Overridable Function Validate(manager As ValidationManager, obj As Object) As ValidationErrorCollection
            Return New ValidationErrorCollection()
        End Function
    End Class

    ''' <summary>Reports each property whose metadata marks it Required and that holds no value.</summary>
    Public Class ActivityValidator
        Inherits Validator

        ''' <summary>
        ''' In this stub, validation only reports dependency properties that are marked Required and
        ''' hold no value. The real Windows Workflow Foundation 3 ActivityValidator checks more of
        ''' the activity than that.
        ''' </summary>
        Public Overrides Function Validate(manager As ValidationManager, obj As Object) As ValidationErrorCollection
            Dim errors = MyBase.Validate(manager, obj)
            Dim activity = TryCast(obj, Activity)
            If activity Is Nothing Then Return errors
            For Each dp In DependencyProperty.FromType(activity.GetType())
                Dim required = dp.DefaultMetadata.GetAttributes().OfType(Of ValidationOptionAttribute)().Any(Function(a) a.ValidationOption = ValidationOption.Required)
                If required AndAlso activity.GetValue(dp) Is Nothing Then
                    errors.Add(New ValidationError(String.Format("Property '{0}' is not set on activity '{1}'.", dp.Name, activity.QualifiedName), 278))
                End If
            Next
            Return errors
        End Function
    End Class

    Public Class CompositeActivityValidator
        Inherits ActivityValidator
    End Class

End Namespace
