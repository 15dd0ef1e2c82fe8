Namespace Simple

    Public Enum ChannelType
        Analog
        AnalogTC
    End Enum

    ''' <summary>
    ''' Thermocouple types by name; each maps to the Channels.TCType of the same name.
    ''' </summary>
    Public Enum TCTypeName
        J
        K
        T
        B
        R
        S
        E
        N
    End Enum

End Namespace
