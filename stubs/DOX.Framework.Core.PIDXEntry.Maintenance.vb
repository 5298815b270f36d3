' Stand-in for the host platform's DOX.Framework.Core.PIDXEntry: the element type's id under the
' name the maintenance jobs use.
Namespace DOX.Framework.Core

    Partial Public Class PIDXEntry
        Public ReadOnly Property TypeId As Guid
            Get
                Return TypeUID
            End Get
        End Property
    End Class

End Namespace
