' Stand-in for System.Management and the BitLocker WMI provider, compiled in their place where Windows isn't.
Namespace Global.System.Management

''' <summary>A WMI object's properties, or a method's ReturnValue and out values, by name.</summary>
Public Class ManagementBaseObject
  Inherits Dictionary(Of String, Object)
  Implements IDisposable

  Public Sub Dispose() Implements IDisposable.Dispose
  End Sub
End Class

''' <summary>A volume: DriveLetter ("E:"), ConversionStatus, EncryptionPercentage and IsAutoUnlockKeyStored.</summary>
Public Class ManagementObject
  Inherits ManagementBaseObject

  Public Function GetMethodParameters(MethodName As String) As ManagementBaseObject
    Return Nothing
  End Function

  ''' <summary>Runs a method as the provider does; returns this volume, with ReturnValue set.</summary>
  Public Function InvokeMethod(MethodName As String, InParameters As ManagementBaseObject, Options As Object) As ManagementBaseObject
    Me("ReturnValue") = 0UI
    Select Case MethodName
      Case "ClearAllAutoUnlockKeys"
        Me("IsAutoUnlockKeyStored") = False
      Case "Decrypt"
        If Me("IsAutoUnlockKeyStored") Then
          Me("ReturnValue") = &H80310029UI ' FVE_E_AUTOUNLOCK_ENABLED
        ElseIf Me("ConversionStatus") = 0 Then
          Me("ReturnValue") = &H80310001UI ' FVE_E_NOT_ENCRYPTED
        Else
          Me("ConversionStatus") = 3UI
        End If
      Case "GetConversionStatus"
        If Me("ConversionStatus") = 3 Then
          Me("EncryptionPercentage") = Math.Max(CInt(Me("EncryptionPercentage")) - 25, 0)
          If Me("EncryptionPercentage") = 0 Then Me("ConversionStatus") = 0UI
        End If
    End Select
    Return Me
  End Function

End Class

''' <summary>Finds the volumes whose DriveLetter the query's WHERE clause names.</summary>
Public Class ManagementObjectSearcher

  ''' <summary>The volumes there are; the caller fills it.</summary>
  Public Shared ReadOnly Volumes As New List(Of ManagementObject)

  Private ReadOnly DriveLetter As String

  Public Sub New(Scope As String, Query As String)
    DriveLetter = Query.Split("'"c)(1)
  End Sub

  Public Function [Get]() As List(Of ManagementObject)
    Return Volumes.FindAll(Function(Volume) DriveLetter.Equals(Volume("DriveLetter")))
  End Function

End Class
End Namespace
