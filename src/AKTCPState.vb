''' <summary>
''' Whether an AKUDP socket is open: sckConnected from Connect or ConnectIPv6 until Close.
''' </summary>
Public Enum AKTCPState
    sckClosed
    sckConnected
End Enum
