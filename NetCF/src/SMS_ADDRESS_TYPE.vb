''' <summary>
''' SendMessage writes type 0, SMSAT_UNKNOWN, into each destination address.
''' </summary>
Public Enum SMS_ADDRESS_TYPE
    SMSAT_UNKNOWN
    SMSAT_INTERNATIONAL
    SMSAT_NATIONAL
    SMSAT_NETWORKSPECIFIC
    SMSAT_SUBSCRIBER
    SMSAT_ALPHANUMERIC
    SMSAT_ABBREVIATED
End Enum
