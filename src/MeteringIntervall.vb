' Four interval codes, QH, H, D and V, which XmlSerializer writes and reads under their member
' names.
Imports System
Imports System.Xml.Serialization

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
<System.SerializableAttribute()> _
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", _
IncludeInSchema:=True)> _
Public Enum MeteringIntervall

    '''<remarks/>
    QH

    '''<remarks/>
    H

    '''<remarks/>
    D

    '''<remarks/>
    V
End Enum
