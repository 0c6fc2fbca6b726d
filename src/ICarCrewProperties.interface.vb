''' <summary>
''' Declares one readable and writable Single property that holds a car's initial speed.
''' </summary>
Friend Interface ICarCrewProperties
    Property CarInitialSpeed As Single
End Interface
