' Sets two fields, then saves the activity to a memory stream and loads a copy from it under the
' same parent, round-tripping its serialized state.
Imports System.Workflow.ComponentModel

<Serializable()> Public Class Testactivity1

    Inherits Activity

    Public m_TestPublic As Integer
    Private m_TestPrivate As Integer

    Protected Overrides Function Execute(ByVal executionContext As System.Workflow.ComponentModel.ActivityExecutionContext) As System.Workflow.ComponentModel.ActivityExecutionStatus

        m_TestPublic = 2
        m_TestPrivate = 3

        Dim ms As New System.IO.MemoryStream
        Save(ms)
        ' The stream is rewound because Save leaves it at its end, where Load would find nothing
        ' to read.
        ms.Position = 0
        Dim newAct As Testactivity1 = CType(Testactivity1.Load(ms, Parent), Testactivity1)
        Return ActivityExecutionStatus.Closed

    End Function

End Class
