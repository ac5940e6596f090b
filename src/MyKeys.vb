' The storage keys, read from the XML file at SettingsPath: an element per AZ property.
' The owner's keys file is encrypted with EncryptionKey; no decryption is written here,
' so this reads the plain values of the storage stand-in (Keys.xml).
Public Class MyKeys
    Public Property SettingsPath As String
    Public Property EncryptionKey As String
    Public Property AZStorageName As String
    Public Property AZKey As String
    Public Property AZBlobConainer As String

    Public Sub Load()
        Dim keys As XElement = XDocument.Load(SettingsPath).Root
        AZStorageName = keys.<AZStorageName>.Value
        AZKey = keys.<AZKey>.Value
        AZBlobConainer = keys.<AZBlobConainer>.Value
    End Sub
End Class
