Namespace Types_v090
''' <summary>What GetVolumeConversionStatus asks WMI for, by "Get" + its name.</summary>
Public Enum CONVERSION_INFORMATION_CLASS
  ConversionStatus
End Enum
End Namespace
