' Defines BlipTypes, the metadata tag that marks a blip as belonging to a ped or a car.
Partial Public Class ThugLogic
    Inherits GTA.Script

    Partial Friend Class _MetaObjects
        Inherits CommonBase

        Public Enum BlipTypes
            [Null] = 0
            Ped = 1
            Car = 2
        End Enum

    End Class
End Class
