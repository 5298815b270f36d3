' Stand-in for the element entry of the host platform's framework (DOX.Framework.Core.PIDXEntry,
' PIDXEntryState): one row of TORTERIO_DOX.PIDX as DataElements.SelectElement reads it.
Namespace DOX.Framework.Core

    Public Enum PIDXEntryState
        Active = 0
        Released = 1
        Deactivated = 2
        Deleted = 99
    End Enum

    ''' <summary>An element's PIDX entry.</summary>
    Partial Public Class PIDXEntry
        Public Sub New()
        End Sub
        Public Property UID As Guid
        Public Property HID As HID
        Public Property TypeUID As Guid
        Public Property Text As String
        Public Property TableName As String
    End Class

End Namespace
