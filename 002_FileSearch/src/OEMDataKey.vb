''' <summary>
''' Holds the key that XmlEncryption hands to Encryption.Symmetric for the OEM data's .enc file.
''' </summary>
Friend NotInheritable Class OEMDataKey
    Public Shared ReadOnly [Default] As New Encryption.Data("FileSearch OEMData")
End Class
