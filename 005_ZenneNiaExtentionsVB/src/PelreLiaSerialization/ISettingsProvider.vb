Namespace PelreLiaSerialization
''' <summary>
''' A form whose own settings are kept with its position and size (the VB form of the C#
''' Common.FormSettings.ISettingsProvider, over this namespace's SerializableDictionary).
''' </summary>
Public Interface ISettingsProvider
    Property Settings As SerializableDictionary(Of String, Object)
End Interface
End Namespace
