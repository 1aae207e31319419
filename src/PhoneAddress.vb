''' <summary>
''' Pairs an SMS address type with the address characters, and lists the types numbered from zero.
''' </summary>
Public Structure PhoneAddress
    Public AddressType As SMS_ADDRESS_TYPE
    Public Address() As Char
End Structure

Public Enum SMS_ADDRESS_TYPE
    SMSAT_UNKNOWN = 0
    SMSAT_INTERNATIONAL
    SMSAT_NATIONAL
    SMSAT_NETWORKSPECIFIC
    SMSAT_SUBSCRIBER
    SMSAT_ALPHANUMERIC
    SMSAT_ABBREVIATED
End Enum
