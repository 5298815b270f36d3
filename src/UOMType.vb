''' <summary>
''' No member carries XmlEnum, so each code is read and written by its exact name. Renaming or
''' changing case breaks existing documents, and an unlisted code fails deserialization.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "4.8.3928.0")> _
<System.SerializableAttribute()> _
<System.Xml.Serialization.XmlTypeAttribute(Namespace:="http://www.ebutilities.at/schemata/customerprocesses/consumptionrecord/01p21", IncludeInSchema:=True)> _
Public Enum UOMType

    '''<remarks/>
    PROZ

    '''<remarks/>
    CELS

    '''<remarks/>
    PCE

    '''<remarks/>
    EUR

    '''<remarks/>
    MB

    '''<remarks/>
    GB

    '''<remarks/>
    TB

    '''<remarks/>
    H

    '''<remarks/>
    TAG

    '''<remarks/>
    MIN

    '''<remarks/>
    MON

    '''<remarks/>
    KVARH

    '''<remarks/>
    MVARH

    '''<remarks/>
    KWT

    '''<remarks/>
    MWT

    '''<remarks/>
    GWT

    '''<remarks/>
    KWH

    '''<remarks/>
    MWH

    '''<remarks/>
    GWH

    '''<remarks/>
    LE

    '''<remarks/>
    M2

    '''<remarks/>
    M3

    '''<remarks/>
    BM3

    '''<remarks/>
    NM3

    '''<remarks/>
    BM3H

    '''<remarks/>
    NM3H

    '''<remarks/>
    KWHH

    '''<remarks/>
    PAU
End Enum
