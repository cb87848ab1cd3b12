Namespace TB.Enumerations
''' <summary>
''' Enumerazioni generiche utilizzate dal componente
''' </summary>
Friend Module modEnumeration
  ''' <summary>
  ''' Enumerazione dello stato della classe
  ''' </summary>
  Public Enum InitializeEnum As Byte
    ''' <summary>
    ''' Zero, so an unset field reads as NotInitialized.
    ''' </summary>
    NotInitialized
    Initialized
    IsInitializing
  End Enum
End Module
End Namespace
