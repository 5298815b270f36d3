' Lets a configuration section name its own .NET type in a type attribute, and deserializes the
' section element into an instance of that type with XmlSerializer, using the section's element
' name as the root. The configuration system calls Create, which returns that object, or Nothing
' when no section node is passed.
Imports System.Xml.Serialization
Imports System.Configuration
Imports System.IO
Imports System.Xml

Public Class XMLConfigSectionHandler
    Implements IConfigurationSectionHandler
    'Diese Funktion überprüft das Root-Element der übergebenen Configuration-Section
    Public Function Create(parent As Object, configContext As Object, section As XmlNode) As Object Implements IConfigurationSectionHandler.Create

        Dim ConfigObj As Object
        ConfigObj = Nothing
        If section Is Nothing Then
            Return ConfigObj
        End If
        ' XPath string() turns an absent attribute into empty text, which the next check rejects.
        Dim TypeAtt As String = CStr(section.CreateNavigator().Evaluate("string(@type)"))

        'Typ des Konfigurations-Objekts ermitteln
        If String.IsNullOrEmpty(TypeAtt) Then Throw New InvalidOperationException("Type-attribute not specified for current configuration-node (" & section.LocalName & ").")
        ' Type.GetType needs an assembly-qualified name unless the type is in the calling assembly
        ' or mscorlib, and it returns Nothing instead of throwing when the type cannot be loaded.
        Dim ObjType As Type = Type.GetType(TypeAtt)
        If ObjType Is Nothing Then Throw New InvalidOperationException("Specified type cannot be loaded (" & TypeAtt & ") for current configuration-node (" & section.LocalName & ").")

        'Deserializer instanzieren
        Dim x As New XmlSerializer(ObjType, New XmlRootAttribute(section.LocalName))
        Dim reader As New XmlNodeReader(section)


        ' Deserialization errors reach the configuration system unchanged, and the Finally only
        ' drops the local serializer reference.
        Try
            ConfigObj = x.Deserialize(reader)
        Catch exp As Exception
            Throw
        Finally
            x = Nothing

        End Try
        Return ConfigObj

    End Function

End Class
