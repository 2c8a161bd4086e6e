' Stand-in for the enums of the maker's messaging library (VelmeNex.ZennoRia.Messaging): MessageFunction,
' MessagingIcon, MessagingSounds and MessagingCardinalPosition, with only the members the wizard uses.
Namespace VelmeNex.ZennoRia.Messaging

    ' The buttons of a message.
    Public Enum MessageFunction
        OKOnly = 0
    End Enum

    ' The icon shown beside a message.
    Public Enum MessagingIcon
        [Error] = 0
    End Enum

    ' The system sound played as a message shows.
    Public Enum MessagingSounds
        [Error] = 0
    End Enum

    ' Where a wait window is placed.
    Public Enum MessagingCardinalPosition
        MiddleCenter = 0
    End Enum

End Namespace
