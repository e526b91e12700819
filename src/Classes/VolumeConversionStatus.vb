Namespace Classes
''' <summary>A volume's ConversionStatus and EncryptionPercentage, as GetConversionStatus reports them.</summary>
Public Class VolumeConversionStatus

  Public Const FullyDecrypted As UInteger = 0

  Public Property Status As UInteger
  Public Property Percentage As UInteger

End Class
End Namespace
