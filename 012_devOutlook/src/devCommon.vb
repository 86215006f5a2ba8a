' Declares ConfigTemp, a project-wide packet that starts as Nothing.
Imports UCClient.dbApp

Module devCommon
    Public ConfigTemp As UCClient.dbPacket = Nothing

End Module
