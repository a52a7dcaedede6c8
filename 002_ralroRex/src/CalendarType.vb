''' <summary>
''' Calendar choices, written to and read from JSON by name rather than number.
''' </summary>
<Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
Public Enum CalendarType
    Gregorian
    Hebrew
End Enum
