' Describes one named delay, read from XML attributes, and turns it into a TimeSpan. A collection
' class wraps a list of such delays under a namespaced root element for XmlSerializer. A caller
' deserializes DelayConfigCollection, picks an entry from Delays and calls CreateTimeSpan on it.
Imports System.Xml.Serialization
Imports Microsoft.VisualBasic
Imports System

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.312"),
 System.SerializableAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
    Public Class DelayConfig
    ''' <summary>
    ''' Name stays "notset" when the XML has no name attribute, while Value and Unit keep their type
    ''' defaults.
    ''' </summary>
    Private _name As String = "notset"
    Private _value As Double
    Private _unit As DelayUnit

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="name")>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="unit")>
    Public Property Unit() As DelayUnit
        Get
            Return _unit
        End Get
        Set(ByVal value As DelayUnit)
            _unit = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute(AttributeName:="value")>
    Public Property Value() As Double
        Get
            Return _value
        End Get
        Set(ByVal value As Double)
            _value = value
        End Set
    End Property

    ''' <summary>
    ''' The fixed-length units map straight onto TimeSpan factories and keep fractions, so Value 1.5
    ''' with Hours gives 90 minutes.
    ''' </summary>
    Public Function CreateTimeSpan() As TimeSpan
        Select Case Unit
            Case DelayUnit.Days
                Return TimeSpan.FromDays(Value)
            Case DelayUnit.Hours
                Return TimeSpan.FromHours(Value)
            Case DelayUnit.Minutes
                Return TimeSpan.FromMinutes(Value)
                ' Months have no fixed length, so the span is measured on the calendar from now.
                ' Value is truncated (2.9 becomes 2, -1.5 becomes -1), added with AddMonths, and
                ' the current time is subtracted again. From 31 January, 1 month lands on the last
                ' day of February, giving 28 or 29 days, so the result depends on when the method
                ' is called.
                Case DelayUnit.Months
                    Dim t As DateTime = DateTime.Now
                    t = t.AddMonths(CType(Math.Truncate(Value), Integer))
                    Return t.Subtract(DateTime.Now)
            Case DelayUnit.Seconds
                Return TimeSpan.FromSeconds(Value)
            ' Any unit value not listed above throws instead of falling back to a default.
            Case Else
                Throw New InvalidOperationException("Unsupported unit specified.")
        End Select
    End Function
End Class

<System.SerializableAttribute(),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.gelderland.nl/schema/icwf/activity/delayConfig", IsNullable:=False)>
    Public Class DelayConfigCollection
    Private _delays() As DelayConfig

    ''' <summary>
    ''' Delays is Nothing when the DelayConfigurations element is absent. Each Delay child becomes
    ''' one DelayConfig, in document order.
    ''' </summary>
    <System.Xml.Serialization.XmlArrayAttribute(ElementName:="DelayConfigurations", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),
     System.Xml.Serialization.XmlArrayItemAttribute("Delay", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=False)>
    Public Property Delays() As DelayConfig()
        Get
            Return _delays
        End Get
        Set(ByVal value As DelayConfig())
            _delays = value
        End Set
    End Property
End Class
