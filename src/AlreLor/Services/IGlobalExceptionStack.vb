' Exposes one mutable exception stack that callers push and pop.
Namespace Services
Public Interface IGlobalExceptionStack
    ReadOnly Property Exceptions As Stack(Of Exception)
End Interface
End Namespace
