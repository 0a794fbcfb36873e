''' <summary>
''' Holds one public status code from a fixed enumeration; a new instance starts at NO_ERRORS, the
''' enum's zero value.
''' </summary>
Public Class MessageStatus

    Public Enum ERROR_STATE_ENUM
        NO_ERRORS
        INVALID_NETWORK_KEY
        MESSAGE_TX_OK
        NO_HARDWARE_CONNECTED
        MY_ADDRESS_INVALID
        COLLECTION_NOT_AVAILABLE
        ADDRESS_CLAIMED_NOT_ALLOWED
        TP_TX_FAILURE
    End Enum

    Public errorState As ERROR_STATE_ENUM

End Class
