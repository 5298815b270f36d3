' Stand-in for the host platform's TORTERIO.BLL.Documents.Document: a stored document as
' DocumentHelper.LoadDocument reads it (plain data).
Namespace TORTERIO.BLL.Documents

    Partial Public Class Document
        Public Property ID As Integer
        Public Property Name As String
        Public Property Ext As String
        Public Property DataType As DocumentHelper.DocumentDataType
        Friend Property Data As Byte()

        Public Function GetDecompressedData() As Byte()
            Return Data
        End Function
    End Class

End Namespace
