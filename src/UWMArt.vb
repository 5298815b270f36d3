''' <summary>
''' The two values a UwmArt can take: Katalog or Register.
''' </summary>
Public Enum UwmArt
    Katalog
    Register
End Enum
