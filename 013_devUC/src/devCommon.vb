' Gives the assembly one shared dbPacket, ConfigTemp, Nothing until assigned.
Imports UCClient

Friend Module devCommon
    Public ConfigTemp As dbPacket = Nothing

End Module
