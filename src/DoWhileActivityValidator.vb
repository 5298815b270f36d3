' Checks a do-while activity during workflow validation. The base composite checks run first, and
' one more error is added unless exactly one child activity is enabled.
Imports System.Workflow.ComponentModel
Imports System.Workflow.ComponentModel.Compiler
Imports System.Workflow.ComponentModel.Design

Public Class DoWhileActivityValidator
    Inherits System.Workflow.ComponentModel.Compiler.CompositeActivityValidator

    Public Overrides Function Validate(ByVal manager As System.Workflow.ComponentModel.Compiler.ValidationManager, ByVal obj As Object) As System.Workflow.ComponentModel.Compiler.ValidationErrorCollection
        Dim validationErrors As New ValidationErrorCollection(MyBase.Validate(manager, obj))
        Dim dowhileActivity As DoWhileActivity = TryCast(obj, DoWhileActivity)
        ' An object of any other type is rejected with an exception instead of a validation error,
        ' after the base checks have already run.
        If Not (TypeOf obj Is DoWhileActivity) Then
            Throw New ArgumentException("Unexpected Argument Type")
        End If
        If dowhileActivity.EnabledActivities.Count <> 1 Then
            validationErrors.Add(New ValidationError("Activity should have one child", 1547))
        End If
        Return validationErrors
    End Function
End Class
