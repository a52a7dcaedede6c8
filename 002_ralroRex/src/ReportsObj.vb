''' <summary>
''' Two interfaces: one exposing extra parameters, the other adding a list type to them.
''' </summary>
Public Interface IymwDictionary_Core
    Property AdditionalParameters() As solvodexDictionary
End Interface

Public Interface IymwDictionary
    Inherits IymwDictionary_Core
    Property ListType() As solvodexDictionary.EnumListTypes
End Interface
