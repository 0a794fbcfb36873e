''' <summary>
''' Public-field record of one position solution with no behaviour of its own; method holds a
''' GNSS_METHOD_ENUM value.
''' </summary>
Public Class GPSSolution
    Public latDeg As Double
    Public lonDeg As Double
    Public altitude As Double
    Public cog As Double
    Public sog As Double
    Public method As GNSS_METHOD_ENUM
    Public time As DateTime

    ''' <summary>
    ''' Each member has an explicit Integer value from 0 to 8, with NO_GPS as 0.
    ''' </summary>
    Public Enum GNSS_METHOD_ENUM As Integer
        NO_GPS = 0
        GNSS_FIX = 1
        DGNSS_FIX = 2
        PRECISE_GNSS = 3
        RTK_FIXED = 4
        RTK_FLOAT = 5
        ESTIMATED = 6
        MANUAL_INPUT = 7
        SIMULATE_MODE = 8
    End Enum

End Class
