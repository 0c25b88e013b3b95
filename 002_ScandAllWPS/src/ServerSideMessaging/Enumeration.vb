' Declares the message kinds and button sets that the message box control uses.
Namespace ServerSideMessaging
#Region "Enumeration Declaration"

Public Enum enMessageType
    ERR = 0
    INFO = 1
    ATTENTION = 2
End Enum

Public Enum enButtonType
    OK = 0
    YESNO = 1
End Enum

#End Region
End Namespace
